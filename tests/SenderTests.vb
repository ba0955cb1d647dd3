Imports PushStub
Imports Xunit

''' <summary>
''' One class, so tests that set the shared MM.Url never run at once.
''' </summary>
Public Class SenderTests
    ''' <summary>
    ''' Quotes, &amp;, +, = and % all need escaping in a form body or in JSON, so text that arrives
    ''' unchanged shows that each sender encodes it correctly.
    ''' </summary>
    Private Const Alarm = "监控区域出现关键词：""库存"" 已变化 & a+b=100%"

    ''' <summary>
    ''' Each test gets a fresh port and stub, with MM.Url pointed at it. The webhook URL is passed
    ''' without a key so that each test chooses its own. Finally stops the stub even when an assert
    ''' fails.
    ''' </summary>
    Private Shared Sub WithStub(test As Action(Of String, PushServer))
        Dim port = OneRequestServer.FreePort()
        Dim stub As New PushServer(port)
        stub.Start()
        Try
            MM.Url = $"http://127.0.0.1:{port}/trigger"
            test($"http://127.0.0.1:{port}/cgi-bin/webhook/send", stub)
        Finally
            stub.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub MMDeliversTheTextUnchanged()
        WithStub(Sub(webhook, stub)
                     Assert.True(MM.SendMsg("code1", Alarm))
                     ' Comparing with a one-element array proves exactly one message was accepted,
                     ' and that it was decoded back to the same text.
                     Assert.Equal({Alarm}, stub.Received)
                 End Sub)
    End Sub

    <Fact>
    Public Sub WXDeliversTheTextUnchanged()
        WithStub(Sub(webhook, stub)
                     Assert.True(WX.SendMsg(webhook & "?key=k1", Alarm))
                     Assert.Equal({Alarm}, stub.Received)
                 End Sub)
    End Sub

    <Fact>
    Public Sub SendersReturnFalseWhenTheServiceAnswersAnError()
        WithStub(Sub(webhook, stub)
                     ' An empty id gets stub code 1 and a webhook without a key gets errcode 1;
                     ' neither reaches Accept.
                     Assert.False(MM.SendMsg("", Alarm))
                     Assert.False(WX.SendMsg(webhook, Alarm))
                     Assert.Empty(stub.Received)
                 End Sub)
    End Sub

    <Fact>
    Public Sub SendersReturnFalseWhenNothingListens()
        ' The port is released with nothing listening, so the connection is refused; each sender
        ' must report False rather than throw.
        Dim port = OneRequestServer.FreePort()
        MM.Url = $"http://127.0.0.1:{port}/trigger"
        Assert.False(MM.SendMsg("code1", Alarm))
        Assert.False(WX.SendMsg($"http://127.0.0.1:{port}/cgi-bin/webhook/send?key=k1", Alarm))
    End Sub
End Class
