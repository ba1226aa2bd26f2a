' Reports timing results for a set of orders on one account and market, where each entry holds an
' order's unique ID, a duration and a ResponsePending value. Entries are added through the locked
' Add or the unlocked AddImp and are exposed through Item, Count and GetEnumerator. They are
' serialised with BinaryWriter's length-prefixed strings and 32-bit integers, and
' ParseMessageBytes reverses that layout field for field. MsgOrderPerformance2 reuses this class
' as its container and relies on AddImp and GetEnumerator.
Option Strict On
Option Explicit On 

Imports T4.Definitions
Imports System.IO
Imports System.Text

<Obsolete("This class not needed when 2.0.77 is minimum version.")> _
Public Class MsgOrderPerformance
	Inherits Message

#Region " Message format version "

	Private Const mciMessageVersion As Int16 = 1
	'V2 changes ----------------
	'V3 changes ----------------

#End Region

#Region " Declarations "

	Public AccountID As String
	Public MarketID As String
	Public App As Definitions.Application

	''' <summary>
	''' Holds Order objects only, since Item and the serialisers cast each entry to Order.
	''' </summary>
	Private moCol As ArrayList	'Of Order

#End Region

#Region " Constructors "

	Public Sub New()

		MyBase.New(MessageType.OrderPerformance, MessageCategory.Order, mciMessageVersion)

	End Sub

	Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)

		MyBase.New(MessageType.OrderPerformance, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)

	End Sub

#End Region

#Region " Overrides "

	Protected Overrides Sub InitMessageData()

		AccountID = ""
		MarketID = ""
		moCol = New ArrayList()

	End Sub

	Public Sub Add(ByVal psUniqueID As String, ByVal piDuration As Integer, ByVal penResponse As ResponsePending)

		' Add runs between SyncCtl.EnterLock and ExitLock. The lock is released in Finally even if
		' creating the Order throws.
		SyncCtl.EnterLock("MsgOrderPerformance::Add")

		Try

			moCol.Add(New Order(psUniqueID, piDuration, penResponse))

		Finally

			SyncCtl.ExitLock("MsgOrderPerformance::Add")

		End Try

	End Sub

	''' <summary>
	''' Adds without taking the lock. It is used by ParseMessageBytes here and in
	''' MsgOrderPerformance2 while each fills a freshly created list.
	''' </summary>
	Friend Sub AddImp(ByVal psUniqueID As String, ByVal piDuration As Integer, ByVal penResponse As ResponsePending)

		moCol.Add(New Order(psUniqueID, piDuration, penResponse))

	End Sub

	Default Public ReadOnly Property Item(ByVal index As Integer) As Order

		Get

			Item = DirectCast(moCol(index), Order)

		End Get

	End Property

	Public ReadOnly Property Count() As Integer

		Get

			Count = moCol.Count

		End Get

	End Property

	''' <summary>
	''' Lets For Each walk the orders in insertion order, as MsgOrderPerformance2 does when it
	''' serialises them.
	''' </summary>
	Public Function GetEnumerator() As IEnumerator

		Return moCol.GetEnumerator()

	End Function

	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim loMemoryStream As MemoryStream
		Dim loWriter As BinaryWriter
		Dim loOrder As Order

		loMemoryStream = New MemoryStream()
		loWriter = New BinaryWriter(loMemoryStream, Encoding.UTF8)

		loWriter.Write(Message.IfNull(AccountID, ""))
		loWriter.Write(Message.IfNull(MarketID, ""))
		loWriter.Write(Convert.ToInt32(App))

		' The count comes before the entries, so the parser knows how many triples to read.
		loWriter.Write(moCol.Count)
		For Each loOrder In moCol

			loWriter.Write(Message.IfNull(loOrder.UniqueID, ""))
			loWriter.Write(loOrder.Duration)
			loWriter.Write(Convert.ToInt32(loOrder.Response))

		Next

		Return loMemoryStream.ToArray()

	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

		Dim loMemoryStream As MemoryStream
		Dim loReader As BinaryReader
		Dim liIndex As Integer
		Dim liCount As Integer

		loMemoryStream = New MemoryStream(pbData)
		loReader = New BinaryReader(loMemoryStream, Encoding.UTF8)

		' The list is replaced rather than cleared, so parsing always starts from an empty
		' collection.
		moCol = New ArrayList()
		' AccountID is upper-cased on read, so "abc" on the wire becomes "ABC" here. MarketID
		' keeps its case.
		AccountID = UCase(loReader.ReadString())
		MarketID = loReader.ReadString()
		App = CType(loReader.ReadInt32(), Definitions.Application)

		liCount = loReader.ReadInt32()

		For liIndex = 0 To liCount - 1

			' VB evaluates arguments left to right, so the ID, duration and response are read in
			' the order they were written.
			AddImp(loReader.ReadString(), _
				   loReader.ReadInt32(), _
				   CType(loReader.ReadInt32(), ResponsePending))

		Next

	End Sub

	Protected Overrides Function BuildMessageXML() As String

		Dim loDoc As Xml.XmlDocument
		Dim loNode As Xml.XmlNode
		Dim loChild As Xml.XmlNode
		Dim loOrder As Order

		loDoc = New Xml.XmlDocument()
		loNode = loDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
		loDoc.AppendChild(loNode)
		XMLUtil.SaveAttribute(loNode, "AccountID", AccountID)
		XMLUtil.SaveAttribute(loNode, "MarketID", MarketID)
		XMLUtil.SaveAttribute(loNode, "App", App.ToString)
		XMLUtil.SaveAttribute(loNode, "Count", moCol.Count.ToString)

		For Each loOrder In moCol

			loChild = loDoc.CreateNode(Xml.XmlNodeType.Element, "Order", "")
			loNode.AppendChild(loChild)
			XMLUtil.SaveAttribute(loChild, "UniqueID", loOrder.UniqueID)
			XMLUtil.SaveAttribute(loChild, "Duration", loOrder.Duration.ToString)
			XMLUtil.SaveAttribute(loChild, "Response", loOrder.Response.ToString)

		Next

		Return XMLUtil.FormatXML(loNode.OuterXml)

	End Function

#End Region

#Region " Embedded Classes "

	Public Class Order

		Public UniqueID As String
		Public Duration As Integer
		Public Response As ResponsePending

		Public Sub New(ByVal psUniqueID As String, _
					   ByVal piDuration As Integer, _
					   ByVal penResponse As ResponsePending)

			UniqueID = psUniqueID
			Duration = piDuration
			Response = penResponse

		End Sub

	End Class

#End Region

End Class
