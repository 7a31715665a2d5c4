Imports System.Drawing
Imports SolidEdgeFramework_VALRETIA

''' <summary>The add-in as the host calls it: connect, command 1 with its dialog, disconnect.</summary>
Public Class AddInTests
    Implements IDisposable

    ''' <summary>
    ''' The add-in's global preferences file, which sits beside its assembly. Each test overwrites
    ''' it and Dispose restores it, so this file is state shared by every test in this class.
    ''' </summary>
    Private ReadOnly _Prefs As String = Path.Combine(Path.GetDirectoryName(GetType(VALRETIATool).Assembly.Location), "ExpERP.xml")
    ''' <summary>
    ''' Field initialisers run before the constructor body, so this captures the shipped preferences
    ''' before the constructor replaces them. It throws if that file is absent.
    ''' </summary>
    Private ReadOnly _ShippedPrefs As String = File.ReadAllText(_Prefs)
    Private ReadOnly _Target As String = NewFolder()
    Private ReadOnly _Messages As New List(Of String)

    Public Sub New()
        ' ShowMessage is reached through the type and is repointed by each new instance. Messages
        ' the add-in would show are collected here, so tests can count them instead of facing a
        ' message box.
        VALRETIATool.ShowMessage = AddressOf _Messages.Add
        ' Points the export's target path at _Target, the folder that Files() then lists.
        GlobalXml(_Target).Save(_Prefs)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Writes the shipped text back, even after a test deleted the file or replaced it with
        ' invalid preferences.
        File.WriteAllText(_Prefs, _ShippedPrefs)
    End Sub

    ''' <summary>Opens Model, connects a new add-in, runs command 1, hands its dialog to Act, disconnects.</summary>
    Private Sub RunCommand(ByVal Model As String, ByVal Act As Action(Of Form1))
        Dim app As New Application
        app.OpenDocument(Model)
        Dim addIn As ISolidEdgeAddIn = New VALRETIATool
        addIn.OnConnection(app)
        ' A Windows Forms timer ticks on this thread's message loop. It can only reach the dialog
        ' while the dialog pumps messages inside OnCommand, so it is started before the command
        ' runs.
        Using timer As New Windows.Forms.Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub()
                                       Dim dialog As Form1 = Windows.Forms.Application.OpenForms.OfType(Of Form1).FirstOrDefault(Function(f) f.Visible)
                                       If dialog Is Nothing Then Return
                                       ' Stopping before Act ensures Act runs once, even if
                                       ' another tick arrives while the dialog is still visible.
                                       timer.Stop()
                                       Act(dialog)
                                   End Sub
            timer.Start()
            addIn.OnCommand(1)
        End Using
        ' Runs after the dialog has closed. The position test relies on this call saving the
        ' dialog position.
        addIn.OnDisconnection()
    End Sub

    Private Function Files() As String()
        ' Bare file names, sorted so that tests can compare the whole array.
        Return Directory.GetFiles(_Target).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
    End Function

    <Fact>
    Public Sub Dialog_ShowsTitleAndCaptionsFromTheTextsAndTheDraftsName()
        Dim shown As String() = Nothing

        RunCommand(WriteModel(NewFolder(), "sheet.dft", "D-1", "0"),
                   Sub(dialog)
                       ' The expected values show that the text box holds the draft's file name,
                       ' sheet.dft.
                       shown = {dialog.Text, dialog.BtnOK.Text, dialog.BtnCancel.Text, dialog.TextBox.Text}
                       dialog.BtnCancel.PerformClick()
                   End Sub)

        Assert.Equal({"Export to ERP", "OK", "Cancel", "sheet.dft"}, shown)
    End Sub

    <Fact>
    Public Sub Ok_OnAnAssembly_WritesNodeAndBomFiles()
        RunCommand(SampleAssembly(NewFolder()), Sub(dialog) dialog.BtnOK.PerformClick())

        Assert.Empty(_Messages)
        Assert.Equal({"bom_A-100.txt", "nodes_A-100.txt"}, Files())
        ' The file takes its name from the top-level ID, A-100. Each node line is ID then Material
        ' joined by ';', the separator GlobalXml sets. Nodes without a material end in an empty
        ' field, as in P-3;.
        Assert.Equal({"A-100;", "S-1;", "P-1;Steel", "P-2;Alu", "P-3;"}, File.ReadAllLines(Path.Combine(_Target, "nodes_A-100.txt")))
        Assert.Equal(5, File.ReadAllLines(Path.Combine(_Target, "bom_A-100.txt")).Length)
    End Sub

    <Fact>
    Public Sub Cancel_WritesNothing()
        RunCommand(SampleAssembly(NewFolder()), Sub(dialog) dialog.BtnCancel.PerformClick())

        Assert.Empty(_Messages)
        Assert.Empty(Files())
    End Sub

    <Theory>
    <InlineData("missing", "Preferences not found")>
    <InlineData("invalid", "No Element fields")>
    Public Sub Ok_WithoutValidGlobalPreferences_RefusesWithTheReason(ByVal Fault As String, ByVal Reason As String)
        ' Either deletes the preferences or writes them without Element fields. Either way OK must
        ' give exactly one message and write no file.
        If Fault = "missing" Then File.Delete(_Prefs) Else GlobalXml(_Target, ElementFields:=False).Save(_Prefs)

        RunCommand(SampleAssembly(NewFolder()), Sub(dialog) dialog.BtnOK.PerformClick())

        Assert.Equal(1, _Messages.Count)
        Assert.Contains(Reason, _Messages(0))
        Assert.Empty(Files())
    End Sub

    <Fact>
    Public Sub Position_IsSavedAtDisconnectionAndUsedAtTheNextStart()
        ' Starts without saved private preferences, so the first run cannot pick up a position
        ' left by an earlier test.
        File.Delete(New MyProgramOptions("").PrivatePrefsFilename)
        Dim model As String = SampleAssembly(NewFolder())
        Dim location As Point

        RunCommand(model, Sub(dialog)
                              dialog.Location = New Point(150, 90)
                              dialog.BtnCancel.PerformClick()
                          End Sub)
        ' A new add-in instance can only learn the position from what the first one saved at
        ' disconnection.
        RunCommand(model, Sub(dialog)
                              location = dialog.Location
                              dialog.BtnCancel.PerformClick()
                          End Sub)

        Assert.Equal(New Point(150, 90), location)
    End Sub

End Class
