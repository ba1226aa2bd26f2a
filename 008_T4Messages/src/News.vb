' Defines three Misc-category news messages and the Indicator record that one of them uses.
' MsgNewsIndicator carries a release (name, country, scheduled and actual times, and a deleted
' flag) with a list of Indicator values. Each Indicator holds optional previous, consensus and
' actual numbers guarded by Has flags. MsgNewsStory carries an authored story with a title, text
' and a category list, and MsgNewsSubscribe carries a single subscribe flag. In each class,
' ParseMessageBytes reads exactly the sequence BuildMessageBytes writes, and BuildMessageXML
' renders the same values as attributes and child elements.
Imports System.Collections.Specialized
Imports System.Xml
Imports System.IO
Imports System.Diagnostics

''' <summary>
''' MsgNewsIndicator
''' Initiator: Server
''' Security Token: Required
''' </summary>
''' <remarks></remarks>
Public Class MsgNewsIndicator : Inherits Message

#Region " Private Constants "

	''' <summary>
	''' New messages declare version 2. ParseMessageBytes does not branch on the version, so it
	''' expects ID2 and SourceID at the end of every payload.
	''' </summary>
	Private Const mciMessageVersion As Short = 2

#End Region

#Region " Private Members "

	''' <summary>
	''' A second ID.
	''' </summary>
	Public ID2 As String

	''' <summary>
	''' Release name.
	''' </summary>
	Public Name As String

	''' <summary>
	''' The country code.
	''' </summary>
	Public Country As String

	''' <summary>
	''' Scheduled time.
	''' </summary>
	Public ScheduledRelease As Date

	''' <summary>
	''' Release Time.
	''' </summary>
	Public ActualRelease As Date

	''' <summary>
	''' Whether Deleted or not.
	''' </summary>
	Public Deleted As Boolean

	''' <summary>
	''' The source providing the data.
	''' </summary>
	Public SourceID As String

	''' <summary>
	''' Indicator information.
	''' </summary>
	Private moList As ArrayList

#End Region

#Region " Constructors "

	Public Sub New()
		MyBase.New(MessageType.NewsIndicator, MessageCategory.Misc, mciMessageVersion)
	End Sub

	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
		MyBase.New(MessageType.NewsIndicator, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, True)
	End Sub

#End Region

#Region " Public Methods "

#End Region

#Region " Overridable Methods "

	Protected Overrides Sub InitMessageData()
		' The list must exist before Add, Count, Item or BuildMessageBytes use it, since each of
		' them dereferences moList directly.
		moList = New ArrayList
	End Sub

	''' <summary>
	''' Reads the layout of BuildMessageBytes; each value is there only when its flag is True.
	''' </summary>
	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim loMemoryStream As New MemoryStream(pbData)
		Dim loBinaryReader As New BinaryReader(loMemoryStream, System.Text.Encoding.UTF8)
		Dim liCount As Integer

		' Skips the Int32 placeholder that BuildMessageBytes writes as 0; its value is not
		' checked.
		loBinaryReader.ReadInt32()

		Name = ReadShortString(loBinaryReader)
		Country = ReadShortString(loBinaryReader)
		' Dates travel as their Int64 Ticks, so the value round-trips exactly, but New Date(ticks)
		' yields DateTimeKind.Unspecified whatever the sender's Kind was.
		ScheduledRelease = New Date(loBinaryReader.ReadInt64)
		ActualRelease = New Date(loBinaryReader.ReadInt64)
		Deleted = ReadBoolean(loBinaryReader)
		' The count uses the IntSize.Byte form and must be read with the same size that
		' BuildMessageBytes wrote it with.
		liCount = ReadInt(loBinaryReader, IntSize.Byte)

		' A fresh list, so parsed indicators replace any that the message already held rather than
		' join them.
		moList = New ArrayList
		For i As Integer = 0 To liCount - 1
			' VB evaluates arguments left to right, so the first short string read becomes the ID
			' and the second the Description, matching the write order.
			Dim loIndicator As New Indicator(ReadShortString(loBinaryReader), ReadShortString(loBinaryReader))
			loIndicator.HasPrevious = ReadBoolean(loBinaryReader)
			' Each double is in the stream only after a True flag. An indicator with Previous 1.2,
			' no consensus and Actual 1.5 reads as True, 8 bytes, False, True, 8 bytes. Skipping a
			' flag check would misalign every later field.
			If (loIndicator.HasPrevious = True) Then
				loIndicator.Previous = loBinaryReader.ReadDouble
			End If
			loIndicator.HasConsensus = ReadBoolean(loBinaryReader)
			If (loIndicator.HasConsensus = True) Then
				loIndicator.Consensus = loBinaryReader.ReadDouble
			End If
			loIndicator.HasActual = ReadBoolean(loBinaryReader)
			If (loIndicator.HasActual = True) Then
				loIndicator.Actual = loBinaryReader.ReadDouble
			End If
			moList.Add(loIndicator)
		Next

		ID2 = ReadShortString(loBinaryReader)
		SourceID = ReadShortString(loBinaryReader)
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim loMemoryStream As New MemoryStream
		Dim loBinaryWriter As New BinaryWriter(loMemoryStream, System.Text.Encoding.UTF8)

		' Four bytes of placeholder that ParseMessageBytes reads and discards; both sides must
		' keep it to stay aligned.
		loBinaryWriter.Write(0)

		WriteShortString(loBinaryWriter, IfNull(Name, ""))
		WriteShortString(loBinaryWriter, IfNull(Country, ""))
		loBinaryWriter.Write(ScheduledRelease.Ticks)
		loBinaryWriter.Write(ActualRelease.Ticks)
		WriteBoolean(loBinaryWriter, Deleted)
		' The indicator count goes out in IntSize.Byte form, unlike the four-byte category count
		' of MsgNewsStory.
		WriteInt(loBinaryWriter, moList.Count, IntSize.Byte)

		Dim loIndicator As Indicator
		For Each loIndicator In moList
			' A Nothing ID or description goes out as an empty string.
			WriteShortString(loBinaryWriter, IfNull(loIndicator.ID, ""))
			WriteShortString(loBinaryWriter, IfNull(loIndicator.Description, ""))
			WriteBoolean(loBinaryWriter, loIndicator.HasPrevious)
			' The value is written only when its flag is True, mirroring the conditional reads in
			' ParseMessageBytes; when the flag is False, the stored number is not sent at all.
			If (loIndicator.HasPrevious = True) Then
				loBinaryWriter.Write(loIndicator.Previous)
			End If
			WriteBoolean(loBinaryWriter, loIndicator.HasConsensus)
			If (loIndicator.HasConsensus = True) Then
				loBinaryWriter.Write(loIndicator.Consensus)
			End If
			WriteBoolean(loBinaryWriter, loIndicator.HasActual)
			If (loIndicator.HasActual = True) Then
				loBinaryWriter.Write(loIndicator.Actual)
			End If
		Next

		WriteShortString(loBinaryWriter, ID2)
		WriteShortString(loBinaryWriter, SourceID)

		Return loMemoryStream.ToArray
	End Function

	Protected Overrides Function BuildMessageXML() As String
		Dim loXmlDocument As New XmlDocument
		Dim loXmlNode As XmlNode = loXmlDocument.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
		Dim loChildNode As XmlNode
		loXmlDocument.AppendChild(loXmlNode)

		XMLUtil.SaveAttribute(loXmlNode, "ID2", ID2)
		XMLUtil.SaveAttribute(loXmlNode, "Name", Name)
		XMLUtil.SaveAttribute(loXmlNode, "Country", Country)
		' Dates use Date.ToString, which formats by the current culture, so this text depends on
		' the machine's culture settings.
		XMLUtil.SaveAttribute(loXmlNode, "ScheduledRelease", ScheduledRelease.ToString)
		XMLUtil.SaveAttribute(loXmlNode, "ActualRelease", ActualRelease.ToString)
		XMLUtil.SaveAttribute(loXmlNode, "Deleted", Deleted.ToString)
		' Count repeats the number of Indicator children appended below.
		XMLUtil.SaveAttribute(loXmlNode, "Count", moList.Count.ToString)

		Dim loIndicator As Indicator
		For Each loIndicator In moList
			loChildNode = loXmlDocument.CreateNode(XmlNodeType.Element, "Indicator", "")
			XMLUtil.SaveAttribute(loChildNode, "ID", loIndicator.ID)
			XMLUtil.SaveAttribute(loChildNode, "Description", loIndicator.Description)
			XMLUtil.SaveAttribute(loChildNode, "HasPrevious", loIndicator.HasPrevious.ToString)
			' Previous, Consensus and Actual are written whatever their Has flags say, so readers
			' must check the matching Has attribute; a value never set shows as 0.
			XMLUtil.SaveAttribute(loChildNode, "Previous", loIndicator.Previous.ToString)
			XMLUtil.SaveAttribute(loChildNode, "HasConsensus", loIndicator.HasConsensus.ToString)
			XMLUtil.SaveAttribute(loChildNode, "Consensus", loIndicator.Consensus.ToString)
			XMLUtil.SaveAttribute(loChildNode, "HasActual", loIndicator.HasActual.ToString)
			XMLUtil.SaveAttribute(loChildNode, "Actual", loIndicator.Actual.ToString)

			loXmlNode.AppendChild(loChildNode)
		Next
		' SourceID is still an attribute of the root element, even though it is saved after the
		' children are appended.
		XMLUtil.SaveAttribute(loXmlNode, "SourceID", SourceID)

		Return loXmlNode.OuterXml

	End Function

	''' <summary>
	''' Holds one indicator's fixed ID and Description plus three optional numbers. Each number
	''' counts only when its Has flag is True, and only then is it serialized.
	''' </summary>
	Public Class Indicator
		''' <summary>
		''' A 5 character ID.
		''' </summary>
		Public ReadOnly ID As String
		''' <summary>
		''' The indicators full name.
		''' </summary>
		Public ReadOnly Description As String

		Public Previous As Double
		''' <summary>
		''' Whether the Previous is set or not.
		''' </summary>
		Public HasPrevious As Boolean = False

		''' <summary>
		''' The Consensus Value.
		''' </summary>
		Public Consensus As Double
		''' <summary>
		''' Whether the Consensus Value is set or not.
		''' </summary>
		Public HasConsensus As Boolean = False

		''' <summary>
		''' The Actual Value.
		''' </summary>
		Public Actual As Double
		''' <summary>
		''' Whether the Actual Value is set or not.
		''' </summary>
		Public HasActual As Boolean = False
		''' <summary>
		''' Used by ParseMessageBytes: all Has flags start False and are then set from the stream.
		''' </summary>
		Friend Sub New(ByVal psID As String, ByVal psDescription As String)
			ID = psID
			Description = psDescription
		End Sub
		''' <summary>
		''' Parses each text with Double.TryParse under the current culture. With "." as the decimal
		''' separator, "2.5" gives 2.5 with the flag True; text that fails to parse leaves 0 and the
		''' flag False.
		''' </summary>
		Friend Sub New(ByVal psID As String, ByVal psDescription As String, ByVal psPrevious As String, ByVal psConsensus As String, ByVal psActual As String)
			ID = psID
			Description = psDescription
			If (Double.TryParse(psConsensus, Consensus) = True) Then
				' An infinite or NaN result is reset to 0 and its flag stays False, so only finite
				' numbers are ever marked present.
				If (Double.IsInfinity(Consensus) OrElse Double.IsNaN(Consensus)) Then
					Consensus = 0
				Else
					HasConsensus = True
				End If
			End If
			If (Double.TryParse(psPrevious, Previous) = True) Then
				If (Double.IsInfinity(Previous) OrElse Double.IsNaN(Previous)) Then
					Previous = 0
				Else
					HasPrevious = True
				End If
			End If
			If (Double.TryParse(psActual, Actual) = True) Then
				If (Double.IsInfinity(Actual) OrElse Double.IsNaN(Actual)) Then
					Actual = 0
				Else
					HasActual = True
				End If
			End If
		End Sub
	End Class

	''' <summary>
	''' Adds an Indicator.
	''' </summary>
	''' <param name="psID"></param>
	''' <param name="psDescription"></param>
	''' <param name="psPrevious"></param>
	''' <param name="psConsensus"></param>
	''' <param name="psActual"></param>
	''' <remarks></remarks>
	Public Sub Add(ByVal psID As String, ByVal psDescription As String, ByVal psPrevious As String, ByVal psConsensus As String, psActual As String)
		' Any exception is written to Trace under the "Error" category with all five inputs, then
		' rethrown with its original stack.
		Try
			moList.Add(New Indicator(psID, psDescription, psPrevious, psConsensus, psActual))
		Catch ex As Exception
			Trace.WriteLine(String.Format("MsgNewsIndicator::Add ID: [{0}], Description: [{1}], Previous: [{2}], Consensus: [{3}], Actual: [{4}], Error: {5}", psID, psDescription, psPrevious, psConsensus, psActual, ex.ToString), "Error")
			Throw
		End Try
	End Sub

	''' <summary>
	''' Indexing. zero based.
	''' </summary>
	''' <param name="index"></param>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Default Public ReadOnly Property Item(ByVal index As Integer) As Indicator
		Get
			' An index outside 0 to Count - 1 makes the ArrayList throw
			' ArgumentOutOfRangeException.
			Return CType(moList(index), Indicator)
		End Get
	End Property

	''' <summary>
	''' Returns the number of Indicators in the Message.
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public ReadOnly Property Count() As Integer
		Get
			Return moList.Count
		End Get
	End Property

	Public Function GetEnumerator() As System.Collections.IEnumerator
		' Items come back typed as Object and must be cast to Indicator; changing the list while
		' enumerating makes the ArrayList enumerator throw.
		Return moList.GetEnumerator
	End Function

	Public Sub Remove(ByVal index As Integer)
		' Later indicators shift down one place, so indexes taken before the call now point to
		' different entries.
		moList.RemoveAt(index)
	End Sub

	Public Sub Clear()
		moList.Clear()
	End Sub

#End Region

End Class ' MsgNewsIndicator

''' <summary>
''' MsgNewsStory
''' Initiator: Server
''' Security Token: Required
''' </summary>
''' <remarks></remarks>
Public Class MsgNewsStory : Inherits Message

#Region " Private Constants "

	Private Const mciMessageVersion As Short = 2

#End Region

#Region " Private Members "

	''' <summary>
	''' A Very Unique string as given by the Source.
	''' </summary>
	Public ID2 As String

	''' <summary>
	''' Name or ID of the reporter (Reuters User)
	''' </summary>
	Public Author As String

	''' <summary>
	''' Date/Time at which the story was created.
	''' </summary>
	Public DateCreated As Date

	''' <summary>
	''' The Title of the story
	''' </summary>
	Public Title As String

	''' <summary>
	''' The Story Text. This may include Simple HTML.
	''' </summary>
	Public Description As String

	''' <summary>
	''' A List of Categories applicable to the story.
	''' </summary>
	Public Categories As StringCollection

	''' <summary>
	''' Whether Deleted or not.
	''' </summary>
	Public Deleted As Boolean

	''' <summary>
	''' The source providing the data.
	''' </summary>
	Public SourceID As String

#End Region

#Region " Constructors "

	Public Sub New()
		MyBase.New(MessageType.NewsStory, MessageCategory.Misc, mciMessageVersion)
	End Sub

	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
		MyBase.New(MessageType.NewsStory, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, True)
	End Sub

#End Region

#Region " Public Methods "

#End Region

#Region " Overridable Methods "

	Protected Overrides Sub InitMessageData()
		Categories = New StringCollection
		' Categories must exist before BuildMessageBytes or BuildMessageXML read its Count.
		Deleted = False
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim loMemoryStream As New MemoryStream
		Dim loBinaryWriter As New BinaryWriter(loMemoryStream, System.Text.Encoding.UTF8)

		' The same Int32 placeholder as in MsgNewsIndicator, which ParseMessageBytes reads and
		' discards.
		loBinaryWriter.Write(0)

		WriteShortString(loBinaryWriter, IfNull(Author, ""))

		loBinaryWriter.Write(DateCreated.Ticks)
		' Title and Description use BinaryWriter.Write(String) and are read back with
		' BinaryReader.ReadString, unlike Author and the categories, which go through the
		' short-string helpers.
		loBinaryWriter.Write(IfNull(Title, ""))
		loBinaryWriter.Write(IfNull(Description, ""))
		WriteBoolean(loBinaryWriter, Deleted)

		' The category count is a full Int32 here, so an empty collection costs four bytes and is
		' read back as zero categories.
		loBinaryWriter.Write(Categories.Count)
		Dim lsCategory As String
		For Each lsCategory In Categories
			WriteShortString(loBinaryWriter, IfNull(lsCategory, ""))
		Next

		WriteShortString(loBinaryWriter, ID2)
		WriteShortString(loBinaryWriter, SourceID)

		Return loMemoryStream.ToArray

	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim loMemoryStream As New MemoryStream(pbData)
		Dim loBinaryReader As New BinaryReader(loMemoryStream, System.Text.Encoding.UTF8)
		Dim liCount As Integer

		loBinaryReader.ReadInt32()

		Author = ReadShortString(loBinaryReader)
		DateCreated = New Date(loBinaryReader.ReadInt64)
		Title = loBinaryReader.ReadString
		Description = loBinaryReader.ReadString
		Deleted = ReadBoolean(loBinaryReader)

		' A new collection, so parsed categories replace any that were held before.
		Categories = New StringCollection
		liCount = loBinaryReader.ReadInt32
		For i As Integer = 0 To liCount - 1
			Categories.Add(ReadShortString(loBinaryReader))
		Next

		ID2 = ReadShortString(loBinaryReader)
		SourceID = ReadShortString(loBinaryReader)
	End Sub

	Protected Overrides Function BuildMessageXML() As String
		Dim loXmlDocument As New XmlDocument
		Dim loXmlNode As XmlNode = loXmlDocument.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
		Dim loChildNode As XmlNode
		loXmlDocument.AppendChild(loXmlNode)

		XMLUtil.SaveAttribute(loXmlNode, "ID2", ID2)
		XMLUtil.SaveAttribute(loXmlNode, "Author", Author)
		XMLUtil.SaveAttribute(loXmlNode, "DateCreated", DateCreated.ToString)
		XMLUtil.SaveAttribute(loXmlNode, "Title", Title)
		XMLUtil.SaveAttribute(loXmlNode, "Description", Description)
		XMLUtil.SaveAttribute(loXmlNode, "Deleted", Deleted.ToString)

		' The Categories attribute holds only the count; the names themselves are in the Category
		' child elements.
		XMLUtil.SaveAttribute(loXmlNode, "Categories", Categories.Count.ToString)
		Dim lsCategory As String
		For Each lsCategory In Categories
			loChildNode = loXmlDocument.CreateNode(XmlNodeType.Element, "Category", "")
			XMLUtil.SaveAttribute(loChildNode, "Category", lsCategory)
			loXmlNode.AppendChild(loChildNode)
		Next
		XMLUtil.SaveAttribute(loXmlNode, "SourceID", SourceID)

		Return loXmlNode.OuterXml

	End Function

#End Region

End Class ' MsgNewsStory

''' <summary>
''' MsgNewsSubscribe
''' Initiator: Client
''' Security Token: Required
''' </summary>
''' <remarks></remarks>
Public Class MsgNewsSubscribe : Inherits Message

#Region " Private Constants "

	Private Const mciMessageVersion As Short = 1

#End Region

#Region " Private Members (Do not leave public, use Properties or Explicit accessors) "

	''' <summary>
	''' Stays False until set, since InitMessageData leaves it alone; the whole payload is this one
	''' flag.
	''' </summary>
	Public Subscribe As Boolean

#End Region

#Region " Constructors "

	Public Sub New()
		MyBase.New(MessageType.NewsSubscribe, MessageCategory.Misc, mciMessageVersion)
	End Sub

	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
		MyBase.New(MessageType.NewsSubscribe, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
	End Sub

#End Region

#Region " Public Methods "
#End Region

#Region " Overridable Methods "

	Protected Overrides Sub InitMessageData()
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim loMemoryStream As New MemoryStream
		Dim loBinaryWriter As New BinaryWriter(loMemoryStream, System.Text.Encoding.UTF8)

		WriteBoolean(loBinaryWriter, Subscribe)

		Return loMemoryStream.ToArray

	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

		Dim loMemoryStream As New MemoryStream(pbData)
		Dim loBinaryReader As New BinaryReader(loMemoryStream, System.Text.Encoding.UTF8)

		Subscribe = ReadBoolean(loBinaryReader)

	End Sub

	Protected Overrides Function BuildMessageXML() As String

		Dim loXmlDocument As New XmlDocument
		Dim loXmlNode As XmlNode = loXmlDocument.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
		loXmlDocument.AppendChild(loXmlNode)

		XMLUtil.SaveAttribute(loXmlNode, "Subscribe", Subscribe.ToString)

		Return loXmlNode.OuterXml

	End Function

#End Region

End Class ' MsgNewsSubscribe
