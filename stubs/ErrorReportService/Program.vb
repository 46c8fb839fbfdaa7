' Starts the error-report service stand-in on 127.0.0.1 (default port 8096) until it is stopped.
Module Program

    Sub Main(ByVal args As String())
        Dim port As Integer = 8096
        Dim i As Integer = Array.IndexOf(args, "--port")
        If i >= 0 AndAlso i + 1 < args.Length Then port = Integer.Parse(args(i + 1))
        Using server As New ErrorReportServer(port)
            Console.WriteLine("error-report service stand-in on 127.0.0.1:" & port & "; point the sender at it with http_proxy=http://127.0.0.1:" & port)
            System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite)
        End Using
    End Sub

End Module
