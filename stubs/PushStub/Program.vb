' Starts the push stand-in: mono PushStub.exe [port], 8700 by default.
Module Program
    Sub Main(args As String())
        Dim port = If(args.Length > 0, CInt(args(0)), 8700)
        Console.OutputEncoding = New System.Text.UTF8Encoding(False)
        Call New PushServer(port).Start()
        Console.WriteLine($"PushStub listening on http://127.0.0.1:{port}/")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
