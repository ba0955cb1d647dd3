' Stand-in for the two push services that RunType's alarm senders call, neither of which can be
' reached here: 喵提醒's trigger (POST /trigger, used by MM) and the WeCom group-robot webhook
' (POST /cgi-bin/webhook/send?key=KEY, used by WX). It is not either service: it checks what MM
' and WX send, prints and keeps each message it accepts, and answers success or an error code.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web
Imports Newtonsoft.Json.Linq

Public Class PushServer
    Private ReadOnly listener As New HttpListener

    ''' <summary>
    ''' The texts accepted, in the order they came.
    ''' </summary>
    Public ReadOnly Property Received As New List(Of String)

    Public Sub New(port As Integer)
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
    End Sub

    Public Sub Start()
        listener.Start()
        Task.Run(AddressOf Serve)
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    Private Sub Serve()
        While listener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = listener.GetContext()
            Catch ex As Exception When Not listener.IsListening
                Return
            End Try
            Dim reply As String
            Try
                Using r As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                    reply = Answer(ctx.Request.HttpMethod, ctx.Request.Url.AbsolutePath, ctx.Request.QueryString("key"), r.ReadToEnd())
                End Using
            Catch ex As Exception
                ctx.Response.StatusCode = 400
                reply = "{""errcode"":1,""errmsg"":""bad request""}"
            End Try
            Dim bytes = Encoding.UTF8.GetBytes(reply)
            ctx.Response.ContentType = "application/json; charset=utf-8"
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        End While
    End Sub

    Private Function Answer(method As String, path As String, key As String, body As String) As String
        If method = "POST" AndAlso path = "/trigger" Then
            Dim form = HttpUtility.ParseQueryString(body, Encoding.UTF8)
            If String.IsNullOrEmpty(form("id")) Then Return "{""code"":1,""msg"":""id is missing""}"
            If form("text") Is Nothing Then Return "{""code"":2,""msg"":""text is missing""}"
            Accept($"喵提醒 id={form("id")}", form("text"))
            Return "{""code"":0,""msg"":""ok""}"
        End If
        If method = "POST" AndAlso path = "/cgi-bin/webhook/send" Then
            If String.IsNullOrEmpty(key) Then Return "{""errcode"":1,""errmsg"":""key is missing""}"
            Dim content = CStr(JObject.Parse(body).SelectToken("text.content"))
            If String.IsNullOrEmpty(content) Then Return "{""errcode"":2,""errmsg"":""text.content is missing""}"
            Accept($"WeCom key={key}", content)
            Return "{""errcode"":0,""errmsg"":""ok""}"
        End If
        Throw New ArgumentException(path)
    End Function

    Private Sub Accept(from As String, text As String)
        SyncLock Received
            Received.Add(text)
        End SyncLock
        Console.WriteLine($"{from}: {text}")
    End Sub
End Class
