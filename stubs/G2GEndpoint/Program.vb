' STAND-IN for the G2G eRecording endpoint: see G2GStubServer.vb.
Module Program
    ''' <summary>dotnet run --project stubs/G2GEndpoint -- [port]; listens on http://127.0.0.1:port/g2g/ until stopped (Ctrl+C).</summary>
    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, Integer.Parse(args(0)), 8085)
        Dim prefix As String = $"http://127.0.0.1:{port}/g2g/"
        Using server As New G2GStubServer(prefix)
            Console.WriteLine($"G2G stand-in listening on {prefix} (Ctrl+C stops it)")
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Using
    End Sub
End Module
