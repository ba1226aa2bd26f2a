''' <summary>
''' Base for the WT messages: it fixes the separator constants they share and forwards type,
''' category and versions to Message. Subclasses that read bytes use the protected constructor,
''' which passes category Order and False as the final flag. The public byte constructor passes Misc
''' and True instead.
''' </summary>
Public Class WTMessage
	Inherits Message

	''' <summary>
	''' message field delimiter for tokens
	''' </summary>
	''' <remarks></remarks>
	Public Const m_sDeliminator As String = "©"
	Public Const m_sListDeliminator As String = ":"
	''' <summary>
	''' Ends a single message's byte form; a statement link ends with the block terminator instead.
	''' </summary>
	Public Const m_sTerminator As String = vbCrLf
	Public Const m_sBlockTerminator As String = ";" 'Need to allow for multiple messages so we will use a block terminator

	'latest version
	Private Const mciMessageVersion As Integer = 3


	Public Sub New(ByVal peMessageType As MessageType, ByVal piMessageVersion As Short)

		MyBase.New(peMessageType, MessageCategory.Misc, piMessageVersion)

	End Sub

	Public Sub New()
		MyBase.New(MessageType.WebTraderMessage, MessageCategory.Misc, mciMessageVersion)

	End Sub

	Public Sub New(ByVal peMessageType As MessageType, ByVal piMessageVersion As Short, ByVal pbData As Byte())

		MyBase.New(peMessageType, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, True)

	End Sub

	Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory, ByVal piMessageVersion As Short, ByVal pbData() As Byte)
		' Both the read version and the latest version are set to the given version here.
		MyBase.New(penMsgType, penCatagory, piMessageVersion, piMessageVersion, pbData, True, True)
	End Sub

	Protected Sub New(ByVal penType As MessageType, ByVal piReadMessageVersion As Short, ByVal piLatestMessageVersion As Short, ByVal pbData() As Byte)

		MyBase.New(penType, MessageCategory.Order, piReadMessageVersion, piLatestMessageVersion, pbData, True, False)

	End Sub

End Class
