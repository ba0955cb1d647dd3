''' <summary>
''' Defines the settings of one monitoring alarm: AlarmConfig holds the check interval, XPath, alarm
''' text and repeat schedule, a list of AlarmWayItem entries for how to notify, and one
''' AlarmTypeItem for what triggers the alarm. Both item classes implement Clone by copying each
''' property into a new instance, so an edited copy leaves the original unchanged. AlarmConfig and
''' both item classes are marked Serializable, while Title, FilePath and TabPageKey are
''' NonSerialized fields and are left out of binary serialization.
''' </summary>
Public Enum AlarmWay
	弹窗
	微信
	钉钉
	喵提醒
    Skype电话
End Enum

<Serializable>
Public Class AlarmWayItem
	Implements ICloneable

	Public Property Enabled As Boolean = False
	''' <summary>
	''' 警报方式
	''' </summary>
	''' <returns></returns>
	Public Property Type As AlarmWay = AlarmWay.弹窗
	Public Property Data As String

    Public Function Clone() As Object Implements ICloneable.Clone
        Dim alarm As New AlarmWayItem
        alarm.Enabled = Enabled
        alarm.Type = Type
        alarm.Data = Data
        Return alarm
    End Function
End Class

Public Enum AlarmType
	未设置 = -1
	监控区域文本变化时 = 0

	''' <summary>
	''' 更加灵活
	''' </summary>
	''' <remarks></remarks>
	监控区域出现关键词 = 1
	监控区域未出现关键词 = 2

	以JavaScript脚本返回值为准 = 3
End Enum

<Serializable>
Public Class AlarmTypeItem
    Implements ICloneable

    Public Property Type As AlarmType = AlarmType.监控区域文本变化时

    Public Property Data As String

    ''' <summary>
    ''' 只有在文本发生变化时，才会调用JS代码
    ''' </summary>
    ''' <returns></returns>
    Public Property OnlyChangedCallJS As Boolean

    Public Function Clone() As Object Implements ICloneable.Clone
        Dim alarm As New AlarmTypeItem
        alarm.Type = Type
        alarm.Data = Data
        alarm.OnlyChangedCallJS = OnlyChangedCallJS
        Return alarm
    End Function
End Class

<Serializable>
Public Class AlarmConfig
	Public Sub New()
		AlarmWayItems = New List(Of AlarmWayItem)
		' The constructor assigns a new GUID string, so every instance built with New gets a
		' distinct ID instead of the "" default.
		ID = Guid.NewGuid.ToString
	End Sub
	''' <summary>
	''' 给自己和修改时用
	''' </summary>
	''' <remarks></remarks>
	<NonSerialized>
	Public Title As String = ""
	''' <summary>
	''' 给自己和修改时用
	''' </summary>
	''' <remarks></remarks>
	<NonSerialized>
	Public FilePath As String = ""
	''' <summary>
	''' 如果有值，就只查找指定选项卡
	''' </summary>
	''' <remarks></remarks>
	<NonSerialized>
	Public TabPageKey As String = ""

	Public Property ID As String = ""

	''' <summary>
	''' 以秒为单位
	''' </summary>
	''' <returns></returns>
	Public Property CheckInterval As Integer = 20
	''' <summary>
	''' 每次检查时是否要更新控件？
	''' </summary>
	''' <returns></returns>
	Public Property RefreshCheck As Boolean = True

	Public Property AlarmText As String = "" '用来提醒的文本


	''' <summary>
	''' Xpath（JSPath是指浏览器对象）
	''' </summary>
	''' <returns></returns>
	Public Property XPath As String = ""

	Public Property AlarmWayItems As List(Of AlarmWayItem)

    ''' <summary>
    ''' Starts as Nothing, so callers must check it before reading its Type or Data.
    ''' </summary>
    Public Property AlarmTypeItem As AlarmTypeItem = Nothing
	''' <summary>
	''' 总是执行JS脚本
	''' </summary>
	''' <returns></returns>
	Public Property RunJSAfterTextChanged As Boolean = True

	Public Property StopAfterAlarm As Boolean = False

	Public Property Home As String = ""

	''' <summary>
	''' 0无循环
	''' 1每天
	''' 2每周
	''' 3每月
	''' 4每年
	''' </summary>
	''' <returns></returns>
	Public Property TimeType As Integer = 0

	''' <summary>
	''' Lists show an alarm by its Title; because Title is NonSerialized it is not restored by
	''' binary deserialization and must be set again, or ToString returns Nothing.
	''' </summary>
	Public Overrides Function ToString() As String
		Return Title
	End Function
End Class
