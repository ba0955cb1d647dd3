Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Answers one request on 127.0.0.1 with a fixed reply and keeps what it got.
''' </summary>
Friend Class OneRequestServer
    Implements IDisposable

    ''' <summary>
    ''' HttpListener prefixes must end in "/", which the interpolated URL does.
    ''' </summary>
    Public ReadOnly Url As String
    ''' <summary>
    ''' Body and ContentType are set on the callback thread before the response is closed. Post
    ''' reads the whole response before it returns, so after Post they can be read.
    ''' </summary>
    Public Body As Byte()
    Public ContentType As String
    Private ReadOnly listener As New HttpListener

    Public Sub New(reply As Byte())
        Url = $"http://127.0.0.1:{FreePort()}/"
        listener.Prefixes.Add(Url)
        listener.Start()
        ' BeginGetContext is called once, so only the first request is answered.
        listener.BeginGetContext(Sub(ar)
                                     Dim ctx = listener.EndGetContext(ar)
                                     ContentType = ctx.Request.ContentType
                                     Using ms As New MemoryStream
                                         ctx.Request.InputStream.CopyTo(ms)
                                         Body = ms.ToArray()
                                     End Using
                                     ctx.Response.OutputStream.Write(reply, 0, reply.Length)
                                     ctx.Response.Close()
                                 End Sub, Nothing)
    End Sub

    Public Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        ' Binding to port 0 lets the system pick a free port. It is read and then released, so the
        ' listener can take it.
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    ''' <summary>
    ''' Closing the listener frees the port even when no request came.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub
End Class
