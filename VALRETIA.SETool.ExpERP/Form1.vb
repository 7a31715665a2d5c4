Imports SolidEdgeDraft_VALRETIA
Imports log4net
Imports VALRETIA.SETool.Framework

Partial Public Class Form1

    Friend Property MyTCommandInfo As CommandInfo
    Private _FormDataLoaded As Boolean = False
    Dim DftDoc As SolidEdgeDraft_VALRETIA.DraftDocument

#Region "Instantiate Form"
    Public Sub New()
        InitializeComponent()
        AddHandler Me.VisibleChanged, AddressOf Form1_VisibleChanged
    End Sub
#End Region

#Region "OK or Cancel"
    ' Inform the SolidEdgeTool1Ex object to release the current running command
    Private Sub OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles BtnOK.Click
        ' Records the last top and left location.
        ' If the Form.Visible is false, the GetCurrentLocation
        ' always returns -32000 meaning that the user
        ' minimizes the form.
        _FormDataLoaded = False
        ' The position is stored in the private options and passed back to SetFormMode on the next
        ' load, so it has to be read here while the form is still visible.
        MyTCommandInfo.Parent.GetCurrentLocation(Me, MyTCommandInfo.DialogFloating, _
                                                 VALRETIATool.MyOptions.PrivateConfig.ToolForm1Left, _
                                                 VALRETIATool.MyOptions.PrivateConfig.ToolForm1Top)
        VALRETIATool.ExportActiveDocument()
        ' Hides the form
        Me.Hide()
        ' Tell Solid Edge to terminate the command
        MyTCommandInfo.Parent.TerminateRunningCommand()
    End Sub

    ''' <summary>
    ''' Runs the same steps as OK_Click but exports nothing. The Esc key also lands here, because BtnCancel is the
    ''' form's CancelButton.
    ''' </summary>
    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles BtnCancel.Click
        ' Records the last top and left location.
        ' If the Form.Visible is false, the GetCurrentLocation
        ' always returns -32000 meaning that the user
        ' minimizes the form.
        _FormDataLoaded = False
        MyTCommandInfo.Parent.GetCurrentLocation(Me, MyTCommandInfo.DialogFloating, _
                                                 VALRETIATool.MyOptions.PrivateConfig.ToolForm1Left, _
                                                 VALRETIATool.MyOptions.PrivateConfig.ToolForm1Top)
        ' Hides the form
        Me.Hide()
        ' Tell Solid Edge to terminate the command
        MyTCommandInfo.Parent.TerminateRunningCommand()

    End Sub
#End Region

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim iResult As Integer
        Me.Text = VALRETIATool.MyNls.GetNLString("Cmd1.CmdText", iResult)
        ' A positive iResult means the lookup did not return a usable text, so the English title
        ' is used instead.
        If iResult > 0 Then
            Me.Text = "Export to ERP"
        End If
        InitForm()
        ' Records the last top and left location.
        MyTCommandInfo.Parent.SetFormMode(Me, VALRETIATool.SEApplication, False, MyTCommandInfo.DialogFloating, VALRETIATool.MyOptions.PrivateConfig.ToolForm1Left, VALRETIATool.MyOptions.PrivateConfig.ToolForm1Top)
        FillFormInfo()
        _FormDataLoaded = True

    End Sub

    ''' <summary>
    ''' OK and Cancel only hide the form; when it is shown again, its document info is read anew.
    ''' </summary>
    Private Sub Form1_VisibleChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Visible AndAlso Not _FormDataLoaded Then
            FillFormInfo()
            _FormDataLoaded = True
        End If
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing

        ' OK and Cancel only hide the form. This also keeps the position when the form is really
        ' closed.
        MyTCommandInfo.Parent.GetCurrentLocation(Me, MyTCommandInfo.DialogFloating, VALRETIATool.MyOptions.PrivateConfig.ToolForm1Left, VALRETIATool.MyOptions.PrivateConfig.ToolForm1Top)
    End Sub

    Private Sub InitForm()
        Dim iResult As Integer
        ' iResult is not checked here, so the captions are whatever GetNLString returns, with no
        ' fallback text.
        BtnOK.Text = VALRETIATool.MyNls.GetNLString("Form1.ButtonOK", iResult)
        BtnCancel.Text = VALRETIATool.MyNls.GetNLString("Form1.ButtonAbort", iResult)

    End Sub

    Private Sub FillFormInfo()
        ' For any other document type, DftDoc stays unset and the text box keeps its current text.
        If VALRETIATool.SEApplication.ActiveDocumentType = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igDraftDocument Then
            DftDoc = CType(VALRETIATool.SEApplication.ActiveDocument, SolidEdgeDraft_VALRETIA.DraftDocument)
            TextBox.Text = DftDoc.Name
        End If


    End Sub
    Private Sub Mouse_MouseClick(ByVal sButton As Short, ByVal sShift As Short, ByVal dX As Double, ByVal dY As Double, ByVal dZ As Double, ByVal pWindowDispatch As Object, ByVal lKeyPointType As Integer, ByVal pGraphicDispatch As Object)

        Return

    End Sub

End Class
