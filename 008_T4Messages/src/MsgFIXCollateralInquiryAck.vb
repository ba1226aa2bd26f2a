' Carries the acknowledgement of a collateral inquiry, with its status, result and report total,
' and converts it between public fields, a FIX tag/value byte stream and an XML element. It
' follows the same cycle as the inquiry message: InitMessageData clears the fields,
' BuildMessageBytes writes the T4 body after the base message, and ParseTag refills the fields one
' tag at a time. BuildMessageXML emits attributes plus one child per party. TotNumReports is held
' as a string, so it passes through with no numeric check.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports System.Text

Public Class MsgFIXCollateralInquiryAck : Inherits MsgFIXBase
	Public CollInquiryID As String
	Public CollInquiryStatus As String
	Public CollInquiryResult As String
	Public TotNumReports As String
	Public Account As String
	Public AccountType As String
	Public Text As String
    Public Parties As List(Of FIXParty)

	Public Sub New()
        MyBase.New(MessageType.FIXCollateralInquiryAck, MessageCategory.Misc)
	End Sub
	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXCollateralInquiryAck, MessageCategory.Misc, piMessageVersion, pbData)
	End Sub

    ''' <summary>
    ''' Resets fields to empty strings and creates a fresh Parties list, which ParseTag appends to
    ''' and BuildMessageBytes counts.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
		BaseInitMessageData()

		CollInquiryID = ""
		CollInquiryStatus = ""
		CollInquiryResult = ""
		TotNumReports = ""
		Account = ""
		AccountType = ""
		Text = ""
        Parties = New List(Of FIXParty)
	End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
		Dim sFIX As New System.Text.StringBuilder()
		sFIX.Append(BaseBuildMessage())

		Dim oParty As FIXParty

		' Versions other than T4 produce only the base message, with no acknowledgement fields.
		Select Case MessageVersion
			Case FIXUtil.FixMessageVersion.T4
				AddTag(sFIX, FIXUtil.FixTags.CollInquiryID, CollInquiryID, False)
				AddTag(sFIX, FIXUtil.FixTags.CollInquiryStatus, CollInquiryStatus, False)
				AddTag(sFIX, FIXUtil.FixTags.CollInquiryResult, CollInquiryResult, False)
				AddTag(sFIX, FIXUtil.FixTags.TotNumReports, TotNumReports, False)
				AddTag(sFIX, FIXUtil.FixTags.Account, Account, True)
				AddTag(sFIX, FIXUtil.FixTags.AccountType, AccountType, True)
				' For example, two parties give NoPartyIDs=2 followed by PartyID, PartyRole,
				' PartyID, PartyRole, with each pair in list order.
				If Parties.Count > 0 Then
					AddTag(sFIX, FIXUtil.FixTags.NoPartyIDs, Parties.Count, False)
					For Each oParty In Parties
						AddTag(sFIX, FIXUtil.FixTags.PartyID, oParty.PartyID, False)
						AddTag(sFIX, FIXUtil.FixTags.PartyRole, oParty.PartyRole, True)
					Next
				End If
				AddTag(sFIX, FIXUtil.FixTags.Text_58, Text, True)

		End Select

		Return System.Text.Encoding.ASCII.GetBytes(sFIX.ToString)

	End Function

    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
		Select Case piTag
			Case CInt(FIXUtil.FixTags.CollInquiryID)
				CollInquiryID = psValue
			Case CInt(FIXUtil.FixTags.CollInquiryStatus)
				CollInquiryStatus = psValue
			Case CInt(FIXUtil.FixTags.CollInquiryResult)
				CollInquiryResult = psValue
			Case CInt(FIXUtil.FixTags.TotNumReports)
				TotNumReports = psValue
			Case CInt(FIXUtil.FixTags.Account)
				Account = psValue
			Case CInt(FIXUtil.FixTags.AccountType)
				AccountType = psValue
			' The count is ignored; Parties grows by one on each PartyID tag instead.
			Case CInt(FIXUtil.FixTags.NoPartyIDs)

			Case CInt(FIXUtil.FixTags.PartyID)
				Parties.Add(New FIXParty)
				Parties(Parties.Count - 1).PartyID = psValue
			' Sets the role on the last party added, so it depends on that party's PartyID having
			' been parsed first.
			Case CInt(FIXUtil.FixTags.PartyRole)
				Parties(Parties.Count - 1).PartyRole = psValue
			Case CInt(FIXUtil.FixTags.Text_58)
				Text = psValue
			' Returning False marks the tag as not consumed by this message.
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
		XMLUtil.SaveAttribute(oNode, "CollInquiryStatus", CollInquiryStatus, False)
		XMLUtil.SaveAttribute(oNode, "CollInquiryResult", CollInquiryResult, False)
		XMLUtil.SaveAttribute(oNode, "TotNumReports", TotNumReports, False)
		XMLUtil.SaveAttribute(oNode, "Account", Account, False)
		XMLUtil.SaveAttribute(oNode, "AccountType", AccountType, False)
		XMLUtil.SaveAttribute(oNode, "Text", Text, False)

		Dim oParty As FIXParty
		' Each party appends its own XML to the root element; the party count is not saved as an
		' attribute.
		For Each oParty In Parties
			oParty.AddMessageXML(oNode)
		Next oParty

		Return oNode.OuterXml

	End Function


End Class
