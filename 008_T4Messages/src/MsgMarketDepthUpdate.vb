' Carries one side of a market's order-book depth change: a buy/sell side, a time, a sequence, an
' implied flag, an index, and an ordered list of price levels, each holding ticks and volume.
' Callers fill the list through Add and read it back through Item, Count or For Each, and the
' Message base class drives InitMessageData, BuildMessageBytes and BuildMessageXML. The binary
' layout puts the first level in the version 1 slot and appends the remaining levels after a count
' added in version 3, so the version 1 fields keep their positions.
Option Strict On
Option Explicit On 

Imports T4.Definitions
Imports System.IO
Imports System.Text

Public Class MsgMarketDepthUpdate
	Inherits MsgMarketBase

#Region " Message Format Version "

	Private Const mciMessageVersion As Int16 = 3
	'- - - - Version 2 changes - - - - - - - - - -
	'    Add implied property
	'- - - - - - - - - - - - - - - - - - - - - - - -
	'- - - - Version 3 changes - - - - - - - - - -
	'    Add object-based properties
	'- - - - - - - - - - - - - - - - - - - - - - - -

#End Region

#Region " Declarations "

	Public BuySell As Definitions.BuySell
	Public Time As Date
       Public Sequence As Long
	Public Implied As Boolean
	''' <summary>
	''' Set to 255 by InitMessageData until a caller changes it, and written as a 32-bit integer
	''' from version 2 on.
	''' </summary>
	Public Index As Integer

	'The items to be sent/parsed
	Private moList As ArrayList

#End Region

#Region " Constructors "

	Public Sub New()

		MyBase.New(MessageType.MarketDepthUpdate, MessageCategory.Depth, mciMessageVersion)

	End Sub

	Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)

		MyBase.New(MessageType.MarketDepthUpdate, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)

	End Sub

#End Region

#Region " Public methods "

	Public Sub Add(ByVal piTicks As Integer, ByVal piVolume As Integer)

		' Items go into moList in call order, and Item casts each one back with DirectCast, so the
		' list only ever holds DepthItem objects.
		moList.Add(New DepthItem(piTicks, piVolume))

	End Sub

	Default Public ReadOnly Property Item(ByVal index As Integer) As DepthItem

		Get

			Item = DirectCast(moList(index), DepthItem)

		End Get

	End Property

	Public ReadOnly Property Count() As Integer

		Get

			Count = moList.Count

		End Get

	End Property

	Public Function GetEnumerator() As IEnumerator

		Return moList.GetEnumerator()

	End Function

	Public Sub RemoveAt(ByVal index As Integer)

		moList.RemoveAt(index)

	End Sub

	Public Sub Clear()

		moList.Clear()

	End Sub

#End Region

#Region " Overrides "

	Protected Overrides Sub InitMessageData()

		moList = New ArrayList()
		' Index starts at 255 for every new or freshly initialised message.
		Index = 255

	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim loMemoryStream As MemoryStream
		Dim loWriter As BinaryWriter
		Dim loDepthItem As DepthItem

		loMemoryStream = New MemoryStream()
		loWriter = New BinaryWriter(loMemoryStream, Encoding.UTF8)

		'Version 1
		loWriter.Write(Message.IfNull(MarketID, ""))
		loWriter.Write(Convert.ToInt32(BuySell))
		' With an empty list, zeros take the place of the first level's ticks and volume, so the
		' version 1 block always has the same size.
		If moList.Count > 0 Then
			loDepthItem = DirectCast(moList(0), DepthItem)
			loWriter.Write(loDepthItem.Ticks)
			loWriter.Write(loDepthItem.Volume)
		Else
			loWriter.Write(0)
			loWriter.Write(0)
		End If
		loWriter.Write(Time.Ticks)
		loWriter.Write(Sequence)
		'Version 2
		loWriter.Write(Implied)
		loWriter.Write(Index)
		'Version 3
		loWriter.Write(moList.Count)

		' The count written just before is the full list size, but the loop starts at 1 because
		' item 0 is already in the version 1 slot. For three items the bytes carry item 0, then
		' the count 3, then items 1 and 2. With zero or one item the loop does not run.
		For i As Integer = 1 To moList.Count - 1
			loDepthItem = Item(i)
			loWriter.Write(loDepthItem.Ticks)
			loWriter.Write(loDepthItem.Volume)
		Next

		BuildMessageBytes = loMemoryStream.ToArray()

	End Function

	Protected Overrides Function BuildMessageXML() As String

		Dim loDoc As Xml.XmlDocument
		Dim loNode As Xml.XmlNode
		Dim loChild As Xml.XmlNode
		Dim loDepthItem As DepthItem

		loDoc = New Xml.XmlDocument()

		loNode = loDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString(), "")
		loDoc.AppendChild(loNode)
		XMLUtil.SaveAttribute(loNode, "MarketID", MarketID)
		XMLUtil.SaveAttribute(loNode, "MarketIdent", MarketIdent)
		XMLUtil.SaveAttribute(loNode, "BuySell", BuySell.ToString)
		XMLUtil.SaveAttribute(loNode, "Time", Time.ToString)
		XMLUtil.SaveAttribute(loNode, "Sequence", Sequence.ToString)
		XMLUtil.SaveAttribute(loNode, "Implied", Implied.ToString)
		XMLUtil.SaveAttribute(loNode, "Index", Index.ToString)

		' Unlike the byte form, the XML lists every item, including the first, as its own
		' DepthItem child.
		For Each loDepthItem In moList

			loChild = loDoc.CreateNode(Xml.XmlNodeType.Element, "DepthItem", "")
			loNode.AppendChild(loChild)
			XMLUtil.SaveAttribute(loChild, "Ticks", loDepthItem.Ticks.ToString)
			XMLUtil.SaveAttribute(loChild, "Volume", loDepthItem.Volume.ToString)

		Next

		Return XMLUtil.FormatXML(loNode.OuterXml)

	End Function

#End Region

#Region " Embedded structures "

	''' <summary>
	''' One price level. Ticks and Volume are both written as 32-bit integers in the byte form.
	''' </summary>
	Public Class DepthItem

		Public Ticks As Integer
		Public Volume As Integer

		Public Sub New(ByVal piTicks As Integer, ByVal piVolume As Integer)

			Ticks = piTicks
			Volume = piVolume

		End Sub

	End Class

#End Region

End Class
