Namespace Text

    ''' <summary>
    ''' Language-dependent texts, read from a file of key=text lines (# starts a comment).
    ''' </summary>
    Public Class NLS
        Private ReadOnly _Texts As New Dictionary(Of String, String)

        Public Sub New(ByVal FileName As String)
            For Each rawLine As String In IO.File.ReadAllLines(FileName, System.Text.Encoding.UTF8)
                Dim line As String = rawLine.Trim()
                Dim eq As Integer = line.IndexOf("="c)
                If line.StartsWith("#") OrElse eq < 1 Then Continue For
                _Texts(line.Substring(0, eq).Trim()) = line.Substring(eq + 1).Trim()
            Next
        End Sub

        ''' <summary>
        ''' The text of Key with {0}, {1}, ... filled from Args, and Result 0; an unknown key gives the
        ''' key itself and Result 1.
        ''' </summary>
        Public Function GetNLString(ByVal Key As String, ByRef Result As Integer, ByVal ParamArray Args() As Object) As String
            Dim text As String = Nothing
            If Not _Texts.TryGetValue(Key, text) Then
                Result = 1
                Return Key
            End If
            Result = 0
            If Args.Length = 0 Then Return text
            Return String.Format(text, Args)
        End Function
    End Class

End Namespace
