' Sends a text notification to a push trigger service by posting a form-encoded id, text, 10-digit
' Unix timestamp and type=json to Url, then reading the JSON reply. A reply counts as success only
' when its "code" field is 0, and any exception yields False.
Imports System.Text.RegularExpressions

Public Class MM
    ''' <summary>
    ''' 喵提醒的触发地址
    ''' </summary>
    Public Shared Property Url As String = "https://miaotixing.com/trigger"

    ''' <summary>
    ''' 发送消息到喵提醒
    ''' </summary>
    ''' <param name="code">唯一码</param>
    ''' <param name="textMsg">文本信息</param>
    ''' <returns>发送是否成功</returns>
    Public Shared Function SendMsg(code As String, textMsg As String) As Boolean
        Try
            Dim fw As New FastWeb
            '发送文本方法
            Dim dataStr As String = String.Format("id={0}&text={1}&ts={2}&type=json", Net.WebUtility.UrlEncode(code), Net.WebUtility.UrlEncode(textMsg), getUnixTime(10))

            Dim data = fw.Post(Url, dataStr, Nothing, Nothing, Nothing)
            Dim str As String = fw.BytesToString(data, True)
            ' The pattern captures the digits after "code":; with no match the group value is "",
            ' so the comparison gives False instead of throwing.
            Dim m = Regex.Match(str, "\x22code\x22\s*:\s*(?<v>\d+)")
            Return m.Groups("v").Value = "0"
        Catch ex As Exception
            Return False
        End Try
    End Function


    Private Shared Function getUnixTime(Optional length As Integer = 13) As String
        ' The epoch is shifted to local time so that subtracting it from Now, which is also local,
        ' gives the elapsed time since the UTC epoch.
        Dim startTime As DateTime = TimeZone.CurrentTimeZone.ToLocalTime(New DateTime(1970, 1, 1, 0, 0, 0, 0))
        If length = 10 Then
            ' Seconds give 10 digits and milliseconds 13. Any other length gives "".
            Return ((Now.Ticks - startTime.Ticks) \ TimeSpan.TicksPerSecond).ToString()
            '转为10位时间戳
        ElseIf length = 13 Then
            Return ((Now.Ticks - startTime.Ticks) \ TimeSpan.TicksPerMillisecond).ToString()
            '转为13位时间戳     
        End If
        Return ""
    End Function
End Class
