Imports System.Runtime.InteropServices

Namespace SETool.Framework

    ''' <summary>A running command: the tool it belongs to and whether its dialog floats.</summary>
    Public Class CommandInfo
        Public Property Parent As ToolBase
        Public Property DialogFloating As Boolean
    End Class

    ''' <summary>
    ''' Base of a tool: runs a command's form as a modal dialog, ends it, and keeps a floating
    ''' dialog's position.
    ''' </summary>
    Public Class ToolBase
        ''' <summary>The position value that means "no position saved".</summary>
        Public Const NoPosition As Integer = -32000

        Private _RunningCommand As Form

        ''' <summary>Releases a COM object; Nothing and objects that are not COM objects are left alone.</summary>
        Public Shared Sub ReleaseCOM(ByVal ComObject As Object)
            If ComObject IsNot Nothing AndAlso Marshal.IsComObject(ComObject) Then Marshal.ReleaseComObject(ComObject)
        End Sub

        ''' <summary>Copies the form's position only while it floats, is visible and not minimized.</summary>
        Public Sub GetCurrentLocation(ByVal CmdForm As Form, ByVal Floating As Boolean, ByRef Left As Integer, ByRef Top As Integer)
            If Floating AndAlso CmdForm.Visible AndAlso CmdForm.WindowState <> FormWindowState.Minimized Then
                Left = CmdForm.Left
                Top = CmdForm.Top
            End If
        End Sub

        ''' <summary>Places a floating form at the saved position, when there is one.</summary>
        Public Sub SetFormMode(ByVal CmdForm As Form, ByVal Application As Object, ByVal TopMost As Boolean, ByVal Floating As Boolean, ByVal Left As Integer, ByVal Top As Integer)
            CmdForm.TopMost = TopMost
            If Floating AndAlso Left <> NoPosition AndAlso Top <> NoPosition Then
                CmdForm.StartPosition = FormStartPosition.Manual
                CmdForm.Location = New Point(Left, Top)
            End If
        End Sub

        ''' <summary>Runs a command: shows its form as a modal dialog until the command ends.</summary>
        Protected Sub RunCommand(ByVal CmdForm As Form)
            _RunningCommand = CmdForm
            Try
                CmdForm.ShowDialog()
            Finally
                _RunningCommand = Nothing
                CmdForm.Dispose()
            End Try
        End Sub

        Public Sub TerminateRunningCommand()
            If _RunningCommand Is Nothing Then Return
            Dim cmdForm As Form = _RunningCommand
            _RunningCommand = Nothing
            cmdForm.Close()
        End Sub
    End Class

End Namespace
