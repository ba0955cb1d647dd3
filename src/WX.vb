' Posts a text message as JSON of the form {"msgtype":"text","text":{"content":...}} to the given
' url. Success means the reply contains "errmsg":"ok", compared case-insensitively; any exception
' gives False.
Imports Newtonsoft.Json
Imports System.Text.RegularExpressions

Public Class WX
    Private Class msg
        Public Property msgtype As String
        Public Property text As New msgText

        Public Sub New(ByVal content As String)
            msgtype = "text"
            text.content = content
        End Sub
    End Class

    Private Class msgText
        ''' <summary>
        ''' 要发送的内容
        ''' </summary>
        Public Property content As String
    End Class

    Public Shared Function SendMsg(url As String, textMsg As String) As Boolean
        Try
            Dim fw As New FastWeb

            Dim data = fw.Post(url, JsonConvert.SerializeObject(New msg(textMsg)), Nothing, Nothing, Nothing)
            Return Regex.IsMatch(fw.BytesToString(data, True), "\x22errmsg\x22\s*:\s*\x22ok\x22", RegexOptions.IgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
