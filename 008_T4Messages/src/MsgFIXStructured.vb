' Defines two FIX messages built on MsgFIXBase: contract availability with a repeated security ID
' group, and email with repeated text lines. Each class resets its fields in InitMessageData and
' serializes to ASCII by appending its own tags, through AddTag, after BaseBuildMessage. It reads
' tags back through ParseTag and renders an XML element holding the base attributes plus one child
' per repeated entry. Each repeated group is written as a count tag followed by one tag per entry;
' parsing accepts the count tag without storing it and appends entries in arrival order.
Imports T4.Common
Imports System.Text
Imports System.Xml
Imports System.Collections.Generic
Imports System.Collections.Specialized
Public Class MsgFIXContractAvailability
    Inherits MsgFIXBase
    Public ContractAvailabilityID As String
    Public AvailabilityStatus As String
    Public LastRptRequested As String
    Public SecurityIDSource As String
    ''' <summary>
    ''' Order is kept from parse to output, and the list size is what gets written as the 8014
    ''' count.
    ''' </summary>
    Public SecurityIDs As List(Of String)
    Public Sub New()
        MyBase.New(MessageType.FixContractAvailability, MessageCategory.Misc)
    End Sub
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FixContractAvailability, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        ContractAvailabilityID = ""
        AvailabilityStatus = ""
        LastRptRequested = ""
        SecurityIDSource = ""
        SecurityIDs = New List(Of String)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lsb As New StringBuilder
        lsb.Append(BaseBuildMessage())
        ' Only the LiffeUTP version adds body tags; for any other version the bytes hold just the
        ' base message.
        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
            Case FIXUtil.FixMessageVersion.LiffeUTP
                AddTag(lsb, "8012", ContractAvailabilityID, False)
                AddTag(lsb, "8013", AvailabilityStatus, False)
                AddTag(lsb, "912", LastRptRequested, True)
                AddTag(lsb, "22", SecurityIDSource, False)
                ' The group is written only when it has entries, so no zero count is sent; two IDs
                ' produce 8014 with value 2 followed by two 48 tags.
                If Me.SecurityIDs.Count > 0 Then
                    AddTag(lsb, "8014", Me.SecurityIDs.Count.ToString(), False)
                    Dim pszSecurityID As String
                    For Each pszSecurityID In Me.SecurityIDs
                        AddTag(lsb, "48", pszSecurityID, False)
                    Next pszSecurityID
                End If
        End Select
        Return Encoding.ASCII.GetBytes(lsb.ToString)
    End Function

    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        Select Case piTag
            Case 8012
                ContractAvailabilityID = psValue
            Case 8013
                AvailabilityStatus = psValue
            Case 912
                LastRptRequested = psValue
            Case 22
                SecurityIDSource = psValue
            ' The count is accepted so the tag is reported as handled, but it is not stored; the
            ' list length comes from how many 48 tags arrive.
            Case 8014
                ' handle in list of Tag48_SecurityIDs
            Case 48
                ' Relies on InitMessageData having created the list before parsing starts.
                SecurityIDs.Add(psValue)
            Case Else
                Return False
        End Select
        Return True
    End Function
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As XmlDocument = New XmlDocument()
        Dim xmlParent As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        xmlDoc.AppendChild(xmlParent)
        SaveBaseAttributes(xmlParent)
        XMLUtil.SaveAttribute(xmlParent, "ContractAvailabilityID", ContractAvailabilityID)
        XMLUtil.SaveAttribute(xmlParent, "AvailabilityStatus", AvailabilityStatus)
        XMLUtil.SaveAttribute(xmlParent, "LastRptRequested", LastRptRequested)
        XMLUtil.SaveAttribute(xmlParent, "SecurityIDSource", SecurityIDSource)

        Dim xmlChild As XmlNode
        Dim pszSecurityID As String
        ' Each ID becomes its own SecurityID child carrying a value attribute, in list order.
        For Each pszSecurityID In Me.SecurityIDs
            xmlChild = xmlDoc.CreateNode(XmlNodeType.Element, "SecurityID", "")
            xmlParent.AppendChild(xmlChild)
            XMLUtil.SaveAttribute(xmlChild, "value", pszSecurityID)
        Next pszSecurityID
        Return xmlParent.OuterXml
    End Function
End Class
Public Class MsgFIXEmail
    Inherits MsgFIXBase
    Public EmailThreadID As String
    Public EmailType As String
    Public OrigTime As String
    Public Subject As String
    Public Text As StringCollection

    Public Sub New()
        MyBase.New(MessageType.FIXEmail, MessageCategory.Misc)
    End Sub
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXEmail, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        EmailThreadID = ""
        EmailType = ""
        OrigTime = ""
        Subject = ""
        Text = New StringCollection
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lsb As New StringBuilder
        lsb.Append(BaseBuildMessage())
        ' Only the CBOE version adds body tags; other versions yield just the base message.
        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
            Case FIXUtil.FixMessageVersion.CBOE
                AddTag(lsb, "164", EmailThreadID, False)
                AddTag(lsb, "94", EmailType, False)
                AddTag(lsb, "42", OrigTime, False)
                AddTag(lsb, "147", Subject, False)
                ' Unlike the contract group, the count is always written; an empty collection
                ' gives 33 with value 0 and no 58 tags.
                AddTag(lsb, "33", CStr(Text.Count), False)
                For Each pszText As String In Text
                    AddTag(lsb, "58", pszText, False)
                Next

        End Select
        Return Encoding.ASCII.GetBytes(lsb.ToString)
    End Function

    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        ' Creates the collection if parsing runs before InitMessageData has set it, so the Add
        ' below has a target.
        If Text Is Nothing Then Text = New StringCollection
        Select Case piTag
            Case 164
                EmailThreadID = psValue
            Case 94
                EmailType = psValue
            Case 42
                OrigTime = psValue
            Case 147
                Subject = psValue
            ' The line count is accepted but ignored; Text ends up with one entry per 58 tag
            ' received.
            Case 33
            Case 58
                Text.Add(psValue)
            Case Else
                Return False
        End Select
        Return True
    End Function

    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As XmlDocument = New XmlDocument()
        Dim xmlParent As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        xmlDoc.AppendChild(xmlParent)
        SaveBaseAttributes(xmlParent)
        XMLUtil.SaveAttribute(xmlParent, "EmailThreadID", EmailThreadID, False)
        XMLUtil.SaveAttribute(xmlParent, "EmailType", EmailType, False)
        XMLUtil.SaveAttribute(xmlParent, "OrigTime", OrigTime, False)
        XMLUtil.SaveAttribute(xmlParent, "Subject", Subject, False)
        Dim xmlChild As XmlNode
        For Each pszText As String In Text
            xmlChild = xmlDoc.CreateNode(XmlNodeType.Element, "Text", "")
            xmlParent.AppendChild(xmlChild)
            ' Each line becomes a Text child whose attribute is also named Text, preserving
            ' collection order.
            XMLUtil.SaveAttribute(xmlChild, "Text", pszText)
        Next
        Return xmlParent.OuterXml
    End Function
End Class
