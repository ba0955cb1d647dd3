' Streams a single file as a raw request body. Set File, read DataLength for the size, then call
' GetBytes repeatedly: each call returns up to PutChunkSize bytes from a stream kept open between
' calls, and an empty array marks the end, when the stream is closed. Clear resets File to "" and
' closes any open stream.
Imports System.IO

Public Class PutFileHelper
    Implements IUploadHelper

    Private fs As FileStream = Nothing
    Private fr As BinaryReader = Nothing

    Public Property File As String
    Public Property PutChunkSize As Integer = 1048576

    Public Sub New()
        Clear()
    End Sub

    Private ReadOnly Property DataLength As Long Implements IUploadHelper.DataLength
        Get
            ' An unset or missing file reports 0 rather than throwing.
            If Not String.IsNullOrEmpty(File) AndAlso My.Computer.FileSystem.FileExists(File) Then
                Return New FileInfo(File).Length
            End If
            Return 0
        End Get
    End Property

    Public Function GetBytes() As Byte() Implements IUploadHelper.GetBytes

        If fs Is Nothing Then
            ' Opened on first call; with File still "" the FileStream constructor throws.
            fs = New FileStream(File, FileMode.Open, FileAccess.Read)
            fr = New BinaryReader(fs)
        End If

        Dim tmp(PutChunkSize - 1) As Byte
        Dim len = fr.Read(tmp, 0, tmp.Length)
        If len = 0 Then
            fr.Dispose()
            fs.Dispose()
            fr = Nothing
            fs = Nothing
            ' After this empty result the next call reopens the file and starts again from the
            ' beginning.
            Return {}
        End If

        Dim res As Byte() = Nothing
        If len = PutChunkSize Then
            Return tmp
        Else
            ReDim res(len - 1)
            Array.Copy(tmp, res, len)
            Return res
        End If
    End Function

    Public Sub Clear() Implements IUploadHelper.Clear
        File = ""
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
