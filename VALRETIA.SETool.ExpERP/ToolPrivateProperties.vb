''' <summary>
''' The per-user options of this tool: the dialog's last position, starting at "no position saved".
''' </summary>
Public Class ToolPrivateProperties
    Public Property ToolForm1Left As Integer = ToolBase.NoPosition
    Public Property ToolForm1Top As Integer = ToolBase.NoPosition
End Class
