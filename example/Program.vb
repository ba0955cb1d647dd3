Imports RunType

' Sends one alarm through each sender to the services at a base address:
' mono Example.exe [http://127.0.0.1:8700]
Module Program
    Sub Main(args As String())
        Dim base = If(args.Length > 0, args(0), "http://127.0.0.1:8700").TrimEnd("/"c)
        MM.Url = base & "/trigger"
        Console.WriteLine("WX: " & WX.SendMsg(base & "/cgi-bin/webhook/send?key=example", "监控区域出现关键词：""库存""").ToString())
        Console.WriteLine("MM: " & MM.SendMsg("example", "监控区域文本变化：""价格""").ToString())
    End Sub
End Module
