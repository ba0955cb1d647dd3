Public Class atText
	''' <summary>
	''' 30.要@的账户
	''' </summary>
	Public Property atAcountIds As New List(Of String)

	''' <summary>
	''' 31.是否@所有人
	''' </summary>
	Public Property isAtAll As Boolean
End Class

Public Class text
	''' <summary>
	''' 32.要发送的内容
	''' </summary>
	Public Property content As String
End Class

''' <summary>
''' text and at are created by default, so they are never Nothing unless replaced.
''' </summary>
Public Class TextModel
	''' <summary>
	''' 26.消息类型，此时固定为text
	''' </summary>
	Public Property msgtype As String
	''' <summary>
	''' 27.要发送的内容
	''' </summary>
	Public Property text As New text

	''' <summary>
	''' 28.@的字段，不能传空
	''' </summary>
	Public Property at As New atText
End Class
