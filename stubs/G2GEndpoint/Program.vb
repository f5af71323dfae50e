' STAND-IN for the G2G eRecording endpoint (see G2GStubServer.vb).
' dotnet run --project stubs/G2GEndpoint -- [port]: serves http://127.0.0.1:port/g2g/ until Ctrl+C.
Module Program
    Sub Main(args As String())
        Dim prefix As String = $"http://127.0.0.1:{If(args.Length > 0, args(0), "8085")}/g2g/"
        Using server As New G2GStubServer(prefix)
            Console.WriteLine($"G2G stand-in listening on {prefix}")
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Using
    End Sub
End Module
