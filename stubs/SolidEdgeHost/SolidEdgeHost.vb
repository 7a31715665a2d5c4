' STAND-IN for the CAD host's part of starting the add-in (not the real host): it opens the model
' file given on the command line as the active document, creates the add-in, connects it, runs
' command 1 (Export to ERP) and disconnects it.
Module SolidEdgeHost

    Function Main(ByVal Args As String()) As Integer
        If Args.Length <> 1 Then
            Console.Error.WriteLine("usage: SolidEdgeHost.exe <model file>")
            Return 2
        End If
        Dim app As New SolidEdgeFramework_VALRETIA.Application
        app.OpenDocument(Args(0))
        Dim addIn As SolidEdgeFramework_VALRETIA.ISolidEdgeAddIn = New VALRETIA.SETool.ExpERP.VALRETIATool
        addIn.OnConnection(app)
        addIn.OnCommand(1)
        addIn.OnDisconnection()
        Return 0
    End Function

End Module
