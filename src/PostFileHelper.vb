' Builds a multipart/form-data body piece by piece and hands it out in blocks. AddTextParameter
' and AddFileParameter append to a queue: header and text bytes are merged into the last bytes
' entry, and each file is its own entry holding only a path. GetBytes takes entries from the
' front, returning a bytes entry whole and streaming a file in PostChunkSize blocks through the
' fs/fr pair, which stays open between calls. DataLength gives the full size in advance, closing
' delimiter included, so a content length can be set before reading. Clear empties the queue and
' closes any open file.
Imports System.Text
Imports System.IO

Public Class PostFileHelper
    Implements IUploadHelper

    Public Enum dataType
        none
        bytes
        file
    End Enum
    ''' <summary>
    ''' One queue entry: either literal bytes or a file path whose contents are read later; dataType
    ''' tells which.
    ''' </summary>
    Private Class data
        Public Property bytes As New List(Of Byte)()
        Public Property file As String = ""
        Public Property dataType As dataType = PostFileHelper.dataType.none
    End Class

    ''' <summary>
    ''' Each delimiter is "--" plus this value, and the closing one adds "--" at the end.
    ''' </summary>
    Private Const boundary = "----WebKitFormBoundarySTXiYx9cNNRDSO7O"
    Private Const textPartHeader = "Content-Disposition: form-data; name=""{0}"""
    Private Const filePartHeader = "Content-Disposition: form-data; name=""{0}""; filename=""{1}"""
    ''' <summary>
    ''' Body pieces in send order; GetBytes removes them from the front, so the queue is consumed by
    ''' reading.
    ''' </summary>
    Private buffer As List(Of data)

    ''' <summary>
    ''' Open only while a file entry is being streamed; the position carries over between GetBytes
    ''' calls.
    ''' </summary>
    Private fs As FileStream = Nothing
    Private fr As BinaryReader = Nothing

    Public Sub New()
        Clear()
    End Sub

    Public ReadOnly Property GetBoundary As String
        Get
            Return boundary
        End Get
    End Property

    Public Property DataEncoding As Encoding = Encoding.UTF8
    Public Property PostChunkSize As Integer = 1048576

    Private ReadOnly Property DataLength As Long Implements IUploadHelper.DataLength
        Get
            Dim len As Long = 0
            For index = 0 To buffer.Count - 1
                Dim d As data = buffer(index)
                If d.dataType = dataType.bytes Then
                    len += d.bytes.Count
                End If
                If d.dataType = dataType.file Then
                    ' File sizes are read from disk when this runs, and FileInfo.Length throws if
                    ' the file is missing.
                    len += New FileInfo(d.file).Length
                End If
            Next

            ' An empty queue gives 0, matching GetBytes returning an empty array; otherwise the
            ' closing delimiter is counted, so a single 50-byte text part gives 50 plus the byte
            ' length of "--", the boundary, "--" and CRLF.
            If len = 0 Then
                Return 0
            Else
                Return len + DataEncoding.GetBytes("--" + boundary + "--" + vbCrLf).Length
            End If
        End Get
    End Property

    Public Function AddTextParameter(ByVal name As String, ByVal value As String) As Byte()
        Dim sb As New StringBuilder()
        sb.AppendLine("--" + boundary)
        sb.AppendLine(String.Format(textPartHeader, name)) ' Content-Disposition: form-data; name="xxx"
        sb.AppendLine() ' <空行>
        sb.AppendLine(value.ToString()) ' 值

        Dim buff As Byte() = DataEncoding.GetBytes(sb.ToString())

        Dim last As data = Nothing
        ' A nonzero Count is True here; merging into the previous bytes entry lets consecutive
        ' parts go out in one block.
        If buffer.Count Then
            Dim i = buffer.Count - 1
            If buffer(i).dataType = dataType.bytes Then
                last = buffer(i)
            End If
        End If
        If last Is Nothing Then
            last = New data
            last.dataType = dataType.bytes
            last.bytes.AddRange(buff)
            buffer.Add(last)
        Else
            last.bytes.AddRange(buff)
        End If
        ' Returns only this part's bytes, not the accumulated body.
        Return buff
    End Function
    Public Function AddFileParameter(ByVal name As String, ByVal path As String, Optional ByVal contentType As String = "") As Byte()
        Dim sb As New StringBuilder()
        Dim fileContentType = contentType
        Dim fileName = My.Computer.FileSystem.GetName(path)
        If String.IsNullOrEmpty(fileContentType) Then
            fileContentType = FastWeb.Get_MIME_Type(path)
        End If
        sb.AppendLine("--" + boundary)
        sb.AppendLine(String.Format(filePartHeader, name, fileName)) ' Content-Disposition: form-data; name="xxx" filename="yyy.jpg"
        sb.AppendLine("Content-Type:" + fileContentType)
        sb.AppendLine() ' <空行>

        ' CRLF that ends the file contents before the next delimiter.
        Dim buff As Byte() = New Byte(1) {13, 10}
        Dim buff2 As Byte() = DataEncoding.GetBytes(sb.ToString())

        Dim last As data = Nothing
        If buffer.Count Then
            Dim i = buffer.Count - 1
            If buffer(i).dataType = dataType.bytes Then
                last = buffer(i)
            End If
        End If

        If last Is Nothing Then
            last = New data
            last.dataType = dataType.bytes
            last.bytes.AddRange(buff2)
            buffer.Add(last)
        Else
            last.bytes.AddRange(buff2)
        End If

        ' Only the path is stored; the contents are read in GetBytes.
        buffer.Add(New data With {.dataType = dataType.file, .file = path})

        last = New data
        last.dataType = dataType.bytes
        last.bytes.AddRange(buff)
        buffer.Add(last)

        ' The return value is the part header plus the trailing CRLF, without the file contents.
        Dim l As New List(Of Byte)
        l.AddRange(buff2)
        l.AddRange(buff)
        Return l.ToArray()
    End Function

    Public Function GetBytes() As Byte() Implements IUploadHelper.GetBytes

        If buffer.Count = 0 Then
            Return {}
        End If

        Dim a As data = buffer(0)

        ' Every file entry is followed by a CRLF bytes entry, so the last entry is always bytes
        ' and the closing delimiter always lands on the final block.
        If a.dataType = dataType.bytes Then
            buffer.RemoveAt(0)
            If buffer.Count = 0 Then
                a.bytes.AddRange(DataEncoding.GetBytes("--" + boundary + "--" + vbCrLf))
            End If
            Return a.bytes.ToArray
        End If

        If fs Is Nothing Then
            fs = New FileStream(a.file, FileMode.Open, FileAccess.Read)
            fr = New BinaryReader(fs)
        End If

        ' For a 2,621,440-byte file with the default chunk size, calls return 1048576, 1048576 and
        ' 524288 bytes; the next read gets 0.
        Dim tmp(PostChunkSize - 1) As Byte
        Dim len = fr.Read(tmp, 0, tmp.Length)
        If len = 0 Then
            fr.Dispose()
            fs.Dispose()
            fr = Nothing
            fs = Nothing
            Me.buffer.RemoveAt(0)
            ' At end of file the stream is closed, the entry is dropped and the recursion returns
            ' the following CRLF entry, so no empty block appears in the middle of the body.
            Return GetBytes()
        End If


        Dim res As Byte() = Nothing
        If len = PostChunkSize Then
            ' A full read returns the buffer itself; a short read is copied into an array of the
            ' exact length.
            Return tmp
        Else
            ReDim res(len - 1)
            Array.Copy(tmp, res, len)
            Return res
        End If

    End Function

    Public Sub Clear() Implements IUploadHelper.Clear
        buffer = New List(Of data)
        If fr IsNot Nothing Then
            fr.Close()
            fr.Dispose()
            fr = Nothing
        End If
        If fs IsNot Nothing Then
            fs.Close()
            fs.Dispose()
            fs = Nothing
        End If
    End Sub
End Class
