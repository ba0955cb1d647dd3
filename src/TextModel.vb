Public Class atText
	''' <summary>
	''' 要@的账户
	''' </summary>
	Public Property atAcountIds As New List(Of String)

	''' <summary>
	''' 是否@所有人
	''' </summary>
	Public Property isAtAll As Boolean
End Class

Public Class text
	''' <summary>
	''' 要发送的内容
	''' </summary>
	Public Property content As String
End Class

''' <summary>
''' text and at are created by default, so they are never Nothing unless replaced.
''' </summary>
Public Class TextModel
	''' <summary>
	''' 消息类型，此时固定为text
	''' </summary>
	Public Property msgtype As String
	''' <summary>
	''' 要发送的内容
	''' </summary>
	Public Property text As New text

	''' <summary>
	''' @的字段，不能传空
	''' </summary>
	Public Property at As New atText
End Class
