''' <summary>
''' The Export to ERP add-in: the host connects it, runs its command 1 (Export to ERP) and
''' disconnects it. It holds the options, the language texts and the CAD application that the
''' dialog and the export use.
''' </summary>
Public Class VALRETIATool
    Inherits ToolBase
    Implements SolidEdgeFramework_VALRETIA.ISolidEdgeAddIn

    Friend Const NLS_FILE_NAME As String = "ExpERP.nls"

    Friend Shared Property MyOptions As MyProgramOptions
    Friend Shared Property MyNls As VALRETIA.Framework.Text.NLS
    Friend Shared Property SEApplication As SolidEdgeFramework_VALRETIA.Application

    ''' <summary>Shows a message to the user; a test sets its own, so that no message box waits for a click.</summary>
    Friend Shared ShowMessage As Action(Of String) = Sub(text) MessageBox.Show(text, "Export to ERP")

    ''' <summary>Keeps the application, reads the texts and the options beside the add-in's assembly.</summary>
    Public Sub OnConnection(ByVal Application As SolidEdgeFramework_VALRETIA.Application) Implements SolidEdgeFramework_VALRETIA.ISolidEdgeAddIn.OnConnection
        Dim addInFolder As String = IO.Path.GetDirectoryName(GetType(VALRETIATool).Assembly.Location)
        SEApplication = Application
        MyNls = New VALRETIA.Framework.Text.NLS(IO.Path.Combine(addInFolder, NLS_FILE_NAME))
        MyOptions = New MyProgramOptions(addInFolder, MyNls)
        SEModelParser.Locals = MyNls
    End Sub

    ''' <summary>Command 1, Export to ERP: shows the dialog as the running command.</summary>
    Public Sub OnCommand(ByVal CommandID As Integer) Implements SolidEdgeFramework_VALRETIA.ISolidEdgeAddIn.OnCommand
        If CommandID <> 1 Then Return
        Dim dialog As New Form1
        dialog.MyTCommandInfo = New CommandInfo With {.Parent = Me, .DialogFloating = True}
        RunCommand(dialog)
    End Sub

    ''' <summary>Saves the per-user options (the dialog's position).</summary>
    Public Sub OnDisconnection() Implements SolidEdgeFramework_VALRETIA.ISolidEdgeAddIn.OnDisconnection
        MyOptions.SaveMyUserChanges()
    End Sub

    ''' <summary>
    ''' Exports the active document under the global preferences: reads it with SEModelParser and
    ''' writes it with TransferOutputFormatter; shows why when that is not possible or fails.
    ''' </summary>
    Friend Shared Sub ExportActiveDocument()
        If Not MyOptions.HasGlobalPrefs Then
            ShowMessage(MyOptions.GlobalPrefsError)
            Return
        End If
        Dim parser As New SEModelParser(MyOptions.PrefsTransfer)
        ' Faults of the field definitions are in ErrText before anything is read.
        If String.IsNullOrEmpty(parser.ErrText) Then
            parser.TopElement = New SETransferElement(SEApplication.ActiveDocument, MyOptions.PrefsTransfer, parser.FormatProvider)
            If parser.ReadInputItems() Then WriteOutput(parser) : Return
        End If
        ShowMessage(parser.ErrText)
    End Sub

    ''' <summary>Writes what the parser read; shows the first failure, or the ready text.</summary>
    Private Shared Sub WriteOutput(ByVal Parser As SEModelParser)
        Dim result As Integer
        Dim formatter As New TransferOutputFormatter
        Dim written As Boolean = formatter.InitOutput(MyOptions.PrefsOutput, Parser) AndAlso
                                 formatter.WriteNodes(Parser.TConfig, Parser) AndAlso formatter.WriteBom(Parser.TConfig, Parser)
        written = formatter.FinalizeOuput() AndAlso written
        If Not written Then
            ShowMessage(formatter.ErrText)
        ElseIf Not String.IsNullOrEmpty(Parser.ErrText) Then
            ShowMessage(Parser.ErrText)
        ElseIf MyOptions.PrefsOutput.ShowReadyMessage Then
            ShowMessage(MyNls.GetNLString("Cmd1.ExportReady", result, MyOptions.PrefsOutput.TargetPath))
        End If
    End Sub

End Class
