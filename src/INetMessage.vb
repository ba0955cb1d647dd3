''' <summary>
''' Contract for a notifier: callers queue a message for a list of alarm ways under a page key, keep
''' per-page alarm notes, toggle AllowAlarm, set AlarmInterval and obtain JavaScript through
''' GetJavaScriptCode.
''' </summary>
Public Interface INetMessage
    Function Inint() As INetMessage

    Sub AddItem(ByVal alarms As List(Of AlarmWayItem), ByVal msg As String, ByVal pageKey As String)

    Function GetAlarmNotes(ByVal pageKey As String) As String
    Sub AddAlarmNote(ByVal pageKey As String, ByVal msg As String)

    Property AllowAlarm As Boolean

    ''' <summary>
    ''' 警报间隔 
    ''' </summary>
    ''' <returns></returns>
    Property AlarmInterval As Integer

    Function GetJavaScriptCode(ByVal code As String, ByVal key As String) As String
End Interface
