Imports System.IO
Imports System.Text
Imports Xunit

Public Class FastWebTests
    ''' <summary>
    ''' Code page 28591 maps each byte 0–255 to exactly one character, so raw has one character per
    ''' body byte. UTF-8 text and random file bytes can then be found as substrings, and lengths can
    ''' be compared as byte counts.
    ''' </summary>
    Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)
    Private Const Closing = "------WebKitFormBoundarySTXiYx9cNNRDSO7O--" & vbCrLf

    ''' <summary>
    ''' Each call makes its own directory from a new Guid, so the file keeps the exact name given
    ''' (photo.jpg for the filename and MIME checks) without clashing. Random is seeded with size,
    ''' so the content can be repeated for a given size.
    ''' </summary>
    Private Shared Function TempFile(name As String, size As Integer) As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N"), name)
        Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        ' A VB array bound is the upper index, so size - 1 gives exactly size bytes.
        Dim bytes(size - 1) As Byte
        Call New Random(size).NextBytes(bytes)
        File.WriteAllBytes(path, bytes)
        Return path
    End Function

    <Fact>
    Public Sub MultipartFormIsStreamedWhole()
        ' At 2500 bytes the file is larger than the 1000-byte chunk size, so FastWeb's loop has to
        ' write several chunks.
        Dim path = TempFile("photo.jpg", 2500)
        Dim helper As New PostFileHelper With {.PostChunkSize = 1000}
        helper.AddTextParameter("msg", "监控区域出现关键词")
        helper.AddFileParameter("file", path)
        ' This is the same value FastWeb uses for ContentLength, so the server's body must have
        ' exactly this many bytes.
        Dim length = CType(helper, IUploadHelper).DataLength

        Using server As New OneRequestServer({})
            Call New FastWeb().Post(server.Url, Nothing, "multipart/form-data; boundary=" & helper.GetBoundary, Nothing, helper)
            Assert.Equal(length, server.Body.LongLength)
            Dim raw = Latin1.GetString(server.Body)
            Assert.Contains(Latin1.GetString(Encoding.UTF8.GetBytes("监控区域出现关键词")), raw)
            Assert.Contains("filename=""photo.jpg""", raw)
            Assert.Contains("Content-Type:" & FastWeb.Get_MIME_Type(path), raw)
            Assert.Equal("image/jpeg", FastWeb.Get_MIME_Type(path))
            Assert.Contains(Latin1.GetString(File.ReadAllBytes(path)), raw)
            ' IndexOf returns the first match, so it equals raw.Length - Closing.Length only when
            ' the closing line appears once, as the very last bytes.
            Assert.Equal(raw.Length - Closing.Length, raw.IndexOf(Closing, StringComparison.Ordinal))
        End Using

        ' Clear in the middle of a file drops it and everything queued.
        helper.AddFileParameter("file", path)
        ' These two reads leave the helper partway through its queued data before Clear is called.
        helper.GetBytes()
        helper.GetBytes()
        helper.Clear()
        Assert.Equal(0, CType(helper, IUploadHelper).DataLength)
        ' An empty array is what ends FastWeb's chunk loop, so a cleared helper sends nothing.
        Assert.Empty(helper.GetBytes())
    End Sub

    <Fact>
    Public Sub RawFileArrivesByteForByte()
        Dim helper As New PutFileHelper With {.File = TempFile("data.bin", 2500), .PutChunkSize = 1000}
        Using server As New OneRequestServer({})
            Call New FastWeb().Post(server.Url, Nothing, "application/octet-stream", Nothing, helper)
            Assert.Equal(File.ReadAllBytes(helper.File), server.Body)
        End Using
        ' A path that does not exist reports a length of 0 rather than throwing.
        helper.File = helper.File & ".missing"
        Assert.Equal(0, CType(helper, IUploadHelper).DataLength)
    End Sub

    <Fact>
    Public Sub FormPostIsUrlEncodedAndReplyDecodes()
        Using server As New OneRequestServer(Encoding.UTF8.GetBytes("收到，谢谢"))
            Dim fw As New FastWeb
            ' A Nothing content type makes FastWeb send the form type that is checked on the next
            ' line.
            Dim reply = fw.Post(server.Url, "id=a&text=b", Nothing, Nothing, Nothing)
            Assert.Equal("application/x-www-form-urlencoded", server.ContentType)
            Assert.Equal("id=a&text=b", Encoding.UTF8.GetString(server.Body))
            Assert.Equal("收到，谢谢", fw.BytesToString(reply, True))
        End Using
    End Sub
End Class
