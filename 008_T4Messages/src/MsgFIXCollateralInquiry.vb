' Converts a collateral inquiry between three forms: public fields, a FIX tag/value byte stream,
' and an XML element. InitMessageData sets every field to an empty string and both repeating
' groups to empty lists. BuildMessageBytes appends the body tags after the base message, and
' ParseTag is fed one tag at a time to fill the same fields back in. BuildMessageXML writes the
' fields as attributes, with group entries added as children. Parties and Qualifiers are rebuilt
' from the order of their entry tags, not from their count tags.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports System.Text

Public Class MsgFIXCollateralInquiry : Inherits MsgFIXBase
	Public CollInquiryID As String
	Public SubscriptionRequestType As String
	Public ResponseTransportType As String
	Public Account As String
	Public AccountType As String
	Public Text As String
    ''' <summary>
    ''' Holds one entry per PartyID tag, each with an ID and a role.
    ''' </summary>
    Public Parties As List(Of FIXParty)
	Public Qualifiers As List(Of FIXInquiryQualifier)

	Public Sub New()
        MyBase.New(MessageType.FIXCollateralInquiry, MessageCategory.Misc)
	End Sub
	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXCollateralInquiry, MessageCategory.Misc, piMessageVersion, pbData)
	End Sub

    ''' <summary>
    ''' The builders check the list counts and the parse cases append to the lists, so both lists
    ''' must exist and start empty.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
		BaseInitMessageData()

		CollInquiryID = ""
		SubscriptionRequestType = ""
		ResponseTransportType = ""
		Account = ""
		AccountType = ""
		Text = ""
        Parties = New List(Of FIXParty)
        Qualifiers = New List(Of FIXInquiryQualifier)
	End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
		Dim sFIX As New System.Text.StringBuilder()
		sFIX.Append(BaseBuildMessage())

		Dim oParty As FIXParty
		Dim oQualifier As FIXInquiryQualifier

		' Only the T4 version gets a body, so any other MessageVersion yields just the base
		' message.
		Select Case MessageVersion
			Case FIXUtil.FixMessageVersion.T4
				AddTag(sFIX, FIXUtil.FixTags.CollInquiryID, CollInquiryID, False)
				AddTag(sFIX, FIXUtil.FixTags.SubscriptionRequestType, SubscriptionRequestType, False)
				AddTag(sFIX, FIXUtil.FixTags.ResponseTransportType, ResponseTransportType, True)
				AddTag(sFIX, FIXUtil.FixTags.Account, Account, True)
				AddTag(sFIX, FIXUtil.FixTags.AccountType, AccountType, True)
				' When the list is empty, neither the count tag nor the group is written, so an
				' inquiry with no parties has no NoPartyIDs tag.
				If Parties.Count > 0 Then
					AddTag(sFIX, FIXUtil.FixTags.NoPartyIDs, Parties.Count, False)
					For Each oParty In Parties
						AddTag(sFIX, FIXUtil.FixTags.PartyID, oParty.PartyID, False)
						AddTag(sFIX, FIXUtil.FixTags.PartyRole, oParty.PartyRole, True)
					Next
				End If

				If Qualifiers.Count > 0 Then
					' The qualifier count goes out under the literal tag 938. ParseTag matches the
					' same literal so the count is accepted and ignored on the way back in.
					AddTag(sFIX, "938", Qualifiers.Count, False)
					For Each oQualifier In Qualifiers
						AddTag(sFIX, FIXUtil.FixTags.CollInquiryQualifier, oQualifier.CollInquiryQualifier, False)
					Next
				End If

				AddTag(sFIX, FIXUtil.FixTags.Text_58, Text, True)

		End Select

		' ASCII encoding turns any character outside that range into '?'.
		Return System.Text.Encoding.ASCII.GetBytes(sFIX.ToString)

	End Function

    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
		Select Case piTag
			Case CInt(FIXUtil.FixTags.CollInquiryID)
				CollInquiryID = psValue
			Case CInt(FIXUtil.FixTags.SubscriptionRequestType)
				SubscriptionRequestType = psValue
			Case CInt(FIXUtil.FixTags.ResponseTransportType)
				ResponseTransportType = psValue
			Case CInt(FIXUtil.FixTags.Account)
				Account = psValue
			Case CInt(FIXUtil.FixTags.AccountType)
				AccountType = psValue
			' The count value is discarded; the list length comes from the number of PartyID tags
			' that follow.
			Case CInt(FIXUtil.FixTags.NoPartyIDs)

			Case CInt(FIXUtil.FixTags.PartyID)
				Parties.Add(New FIXParty)
				Parties(Parties.Count - 1).PartyID = psValue
			' The role goes onto the most recently added party, so each PartyID must come before
			' its PartyRole, as BuildMessageBytes writes them.
			Case CInt(FIXUtil.FixTags.PartyRole)
				Parties(Parties.Count - 1).PartyRole = psValue

			Case 938
			Case CInt(FIXUtil.FixTags.CollInquiryQualifier)
				Qualifiers.Add(New FIXInquiryQualifier)
				Qualifiers(Qualifiers.Count - 1).CollInquiryQualifier = psValue
			Case CInt(FIXUtil.FixTags.Text_58)
				Text = psValue
			' Returning False marks the tag as not handled by this message.
			Case Else
				Return False
		End Select

		Return True

	End Function
	Protected Overrides Function BuildMessageXML() As String
		Dim oXD As New XmlDocument
		Dim oNode As XmlNode = oXD.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
		oXD.AppendChild(oNode)

		Me.SaveBaseAttributes(oNode)
		XMLUtil.SaveAttribute(oNode, "CollInquiryID", CollInquiryID, False)
		XMLUtil.SaveAttribute(oNode, "SubscriptionRequestType", SubscriptionRequestType, False)
		XMLUtil.SaveAttribute(oNode, "ResponseTransportType", ResponseTransportType, False)
		XMLUtil.SaveAttribute(oNode, "Account", Account, False)
		XMLUtil.SaveAttribute(oNode, "AccountType", AccountType, False)
		XMLUtil.SaveAttribute(oNode, "Text", Text, False)

		Dim oParty As FIXParty
		' Each party and qualifier appends its own XML to the root node. No count attribute is
		' stored, since the child elements give it.
		For Each oParty In Parties
			oParty.AddMessageXML(oNode)
		Next oParty

		Dim oQualifier As FIXInquiryQualifier
		For Each oQualifier In Qualifiers
			oQualifier.AddMessageXML(oNode)
		Next oQualifier

		Return oNode.OuterXml

	End Function


End Class
