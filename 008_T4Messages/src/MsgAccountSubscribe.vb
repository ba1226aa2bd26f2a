' Builds a request naming accounts, each with a last-update value, plus a Subscribe mode and two
' flags, and converts it to and from binary and XML. Accounts sit in a dictionary keyed by account
' ID, so repeated IDs keep only the first entry. The parser fills the list through Add. Older
' message versions lack the trailing flags, which then get fixed defaults.
Imports T4Def.Global_Renamed


Public Class MsgAccountSubscribe
	Inherits Message

	Private Const mciMessageVersion As Short = 4

	''' <summary>
	''' Keyed by account ID. Created in InitMessageData and created again at the start of
	''' ParseMessageBytes.
	''' </summary>
	Private moList As Dictionary(Of String, Account)

	Public Subscribe As AccountBuffer
	Public DueToConnection As Boolean
       Public CacheAccount As Boolean


	Public Sub New()
		MyBase.New(MessageType.AccountSubscribe, MessageCategory.Account, mciMessageVersion)

	End Sub
	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
		MyBase.New(MessageType.AccountSubscribe, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)

	End Sub


	''' <summary>
	''' A repeated ID is ignored rather than overwritten, so a later LastUpdate for the same account
	''' is dropped.
	''' </summary>
	Public Sub Add(ByVal psAccountID As String, ByVal plLastUpdate As Long)
		If Not moList.ContainsKey(psAccountID) Then
			moList.Add(psAccountID, New Account(psAccountID, plLastUpdate))
		End If
	End Sub


	Public ReadOnly Property Count() As Integer
		Get
			Return moList.Count
		End Get
	End Property


	''' <summary>
	''' Yields the Account objects, not the ID keys.
	''' </summary>
	Public Function GetEnumerator() As IEnumerator
		Return moList.Values.GetEnumerator
	End Function


	Protected Overrides Sub InitMessageData()
		moList = New Dictionary(Of String, Account)
	End Sub


	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim moMemoryStream As New System.IO.MemoryStream
		Dim moWriter As New System.IO.BinaryWriter(moMemoryStream, System.Text.Encoding.UTF8)
		Dim oAccount As Account

		moWriter.Write(Convert.ToInt32(Subscribe))
		moWriter.Write(moList.Count)

		For Each oAccount In moList.Values
			' BinaryWriter.Write(String) prefixes the UTF-8 bytes with a 7-bit encoded length,
			' which ReadString in the parser expects.
			moWriter.Write(IfNull(oAccount.AccountID, ""))
			moWriter.Write(oAccount.LastUpdate)
		Next

		WriteBoolean(moWriter, DueToConnection)
           WriteBoolean(moWriter, CacheAccount)

		Return moMemoryStream.ToArray
	End Function


	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim moMemoryStream As New System.IO.MemoryStream(pbData)
		Dim moReader As New System.IO.BinaryReader(moMemoryStream, System.Text.Encoding.UTF8)
		Dim iCount As Integer
           Dim iIndex As Integer
           Dim lLastUpdate As Long
           Dim AccountID As String

		moList = New Dictionary(Of String, Account)

		Subscribe = moReader.ReadInt32
		iCount = moReader.ReadInt32

		' The loop runs for the count on the wire, but Add skips duplicates: IDs A, B, A leave
		' Count at 2.
		For iIndex = 0 To iCount - 1
			AccountID = moReader.ReadString
			lLastUpdate = moReader.ReadInt64
			Call Add(AccountID, lLastUpdate)
		Next

		' Version 1 and 2 data ends after the list, so DueToConnection defaults to True.
		' CacheAccount is read only from version 4 on and otherwise defaults to False.
		If MessageVersion > 2 Then
			DueToConnection = ReadBoolean(moReader)
		Else
			DueToConnection = True
		End If

           If MessageVersion > 3 Then
               CacheAccount = ReadBoolean(moReader)
           Else
               CacheAccount = False
           End If
	End Sub


	Protected Overrides Function BuildMessageXML() As String
		Dim oDoc As New Xml.XmlDocument
		Dim oMainNode As Xml.XmlNode
		Dim oNode As Xml.XmlNode
		Dim oAccount As Account

		oMainNode = oDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
		oDoc.AppendChild(oMainNode)

		XMLUtil.SaveAttribute(oMainNode, "Subscribe", Subscribe.ToString)
		XMLUtil.SaveAttribute(oMainNode, "DueToConnection", DueToConnection.ToString)
           XMLUtil.SaveAttribute(oMainNode, "CacheAccount", CacheAccount.ToString)
		XMLUtil.SaveAttribute(oMainNode, "Count", moList.Count.ToString)

		For Each oAccount In moList.Values
			oNode = oDoc.CreateNode(Xml.XmlNodeType.Element, "Account", "")
			oMainNode.AppendChild(oNode)

			XMLUtil.SaveAttribute(oNode, "AccountID", oAccount.AccountID)
			XMLUtil.SaveAttribute(oNode, "LastUpdate", oAccount.LastUpdate.ToString)
		Next

		Return oMainNode.OuterXml
	End Function

	Public Class Account

		Public ReadOnly AccountID As String
		Public ReadOnly LastUpdate As Long


		Friend Sub New(ByVal psAccountID As String, ByVal plLastUpdate As Long)
			AccountID = psAccountID
			LastUpdate = plLastUpdate
		End Sub

	End Class

End Class
