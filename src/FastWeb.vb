Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>
''' The project's HTTP helper, on HttpWebRequest.
''' </summary>
Public Class FastWeb
    ''' <summary>
    ''' POSTs to url and returns the response body. data is sent as UTF-8 unless upload is given,
    ''' which is then the body, streamed chunk by chunk. contentType Nothing means
    ''' application/x-www-form-urlencoded. An error status throws the WebException.
    ''' </summary>
    Public Function Post(url As String, data As String, contentType As String, headers As Dictionary(Of String, String), upload As IUploadHelper) As Byte()
        Dim req = CType(WebRequest.Create(url), HttpWebRequest)
        req.Method = "POST"
        req.ContentType = If(contentType, "application/x-www-form-urlencoded")
        If headers IsNot Nothing Then
            For Each h In headers
                req.Headers(h.Key) = h.Value
            Next
        End If

        If upload Is Nothing Then
            Dim body = Encoding.UTF8.GetBytes(If(data, ""))
            req.ContentLength = body.Length
            Using s = req.GetRequestStream()
                s.Write(body, 0, body.Length)
            End Using
        Else
            req.ContentLength = upload.DataLength
            req.AllowWriteStreamBuffering = False
            Using s = req.GetRequestStream()
                Dim chunk = upload.GetBytes()
                While chunk.Length > 0
                    s.Write(chunk, 0, chunk.Length)
                    chunk = upload.GetBytes()
                End While
            End Using
        End If

        Using res = req.GetResponse(), rs = res.GetResponseStream(), ms As New MemoryStream
            rs.CopyTo(ms)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' utf8 False decodes with the system's default encoding.
    ''' </summary>
    Public Function BytesToString(data As Byte(), utf8 As Boolean) As String
        Return If(utf8, Encoding.UTF8, Encoding.Default).GetString(data)
    End Function

    ''' <summary>
    ''' The content type for a file's extension; application/octet-stream when unknown.
    ''' </summary>
    Public Shared Function Get_MIME_Type(path As String) As String
        Return System.Web.MimeMapping.GetMimeMapping(path)
    End Function
End Class
