' Stand-in for MelroVan's design server: see Server.vb.
Module Program
    Sub Main(ByVal args As String())
        If args.Length < 2 Then
            Console.WriteLine("DesignServer <port> <data folder>")
            Return
        End If
        Dim Site As New Server(CInt(args(0)), args(1))
        Site.Start()
        Console.WriteLine("Design server at http://127.0.0.1:" & args(0) & " serving " & Path.GetFullPath(args(1)))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
