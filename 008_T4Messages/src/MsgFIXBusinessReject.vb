' Adds six body fields for a reject message (referenced sequence number and message type, reject
' ID, reason, text and a manual-order indicator) on top of the shared FIX header. InitMessageData
' clears the header and these fields before each parse. ParseTag picks these tags out of the
' stream, BuildMessageBytes appends them after BaseBuildMessage's header according to
' MessageVersion, and BuildMessageXML renders both as attributes.
Option Explicit On
Imports System.Text
Imports System.Xml
Public Class MsgFIXBusinessReject : Inherits MsgFIXBase


#Region "Message Members"

    Public RefSeqNum As String
    Public RefMsgType As String
    Public BusinessRejectRefID As String
    Public BusinessRejectReason As String
    Public Text As String
    Public ManualOrderIndicator As String

#End Region 'Message Members

#Region "Base Class Methods"

    Public Sub New()
        MyBase.New(MessageType.FIXBusinessReject, MessageCategory.Order)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXBusinessReject, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' ParseMessageBytes runs this before reading any tag. The header reset must go through
    ''' BaseInitMessageData so that Hops exists before any hop tag arrives.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Me.BaseInitMessageData()

        'Custom Message Fields
        RefSeqNum = ""
        RefMsgType = ""
        BusinessRejectRefID = ""
        BusinessRejectReason = ""
        Text = ""
        ManualOrderIndicator = ""

    End Sub

    ''' <summary>
    ''' Writes the header first and then body tags chosen by MessageVersion. Version 2 never writes
    ''' RefSeqNum, and only version 1 writes ManualOrderIndicator. Versions 5 and 6 make 45, 379 and
    ''' 58 optional while always writing 372 and 380. Any other version gets the header alone. The
    ''' ASCII encoding turns any non-ASCII character, such as one in Text, into '?'.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMsg As New StringBuilder
        loMsg.Append(Me.BaseBuildMessage)

        Select Case MessageVersion   'FIX version
            Case 2
                AddTag(loMsg, "372", RefMsgType)
                AddTag(loMsg, "379", BusinessRejectRefID)
                AddTag(loMsg, "380", BusinessRejectReason)
                AddTag(loMsg, "58", Text)

            Case 1
                AddTag(loMsg, "45", RefSeqNum)
                AddTag(loMsg, "372", RefMsgType)
                AddTag(loMsg, "379", BusinessRejectRefID)
                AddTag(loMsg, "380", BusinessRejectReason)
                AddTag(loMsg, "58", Text)
                AddTag(loMsg, "1028", ManualOrderIndicator)

            Case 5
                AddTag(loMsg, "45", RefSeqNum, True)
                AddTag(loMsg, "372", RefMsgType)
                AddTag(loMsg, "379", BusinessRejectRefID, True)
                AddTag(loMsg, "380", BusinessRejectReason)
                AddTag(loMsg, "58", Text, True)

            Case 6
                AddTag(loMsg, "45", RefSeqNum, True)
                AddTag(loMsg, "372", RefMsgType)
                AddTag(loMsg, "379", BusinessRejectRefID, True)
                AddTag(loMsg, "380", BusinessRejectReason)
                AddTag(loMsg, "58", Text, True)

        End Select

        'VB.Net = Unicode Code page: 1200
        Return System.Text.Encoding.ASCII.GetBytes(loMsg.ToString)

    End Function

#End Region 'Base Class Methods

#Region "Parse Methods"

    ''' <summary>
    ''' Returns True for the six body tags so ProcessTagValue stays quiet about them, and False for
    ''' anything else so it can be traced.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Int32, _
                                           ByVal psValue As String) As Boolean

        Select Case piTag
            Case 45
                RefSeqNum = psValue
            Case 372
                RefMsgType = psValue
            Case 379
                BusinessRejectRefID = psValue
            Case 380
                BusinessRejectReason = psValue
            Case 58
                Text = psValue
            Case 1028
                ManualOrderIndicator = psValue
            Case Else
                Return False
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Builds a single element named after MessageType, with header attributes first and the reject
    ''' fields after. It returns only that element's markup, with no XML declaration.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String

        Dim loDoc As New XmlDocument
        Dim loRoot As XmlNode
        loRoot = loDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        loDoc.AppendChild(loRoot)

        SaveBaseAttributes(loRoot)
        XMLUtil.SaveAttribute(loRoot, "RefSeqNum", RefSeqNum)
        XMLUtil.SaveAttribute(loRoot, "RefMsgType", RefMsgType)
        XMLUtil.SaveAttribute(loRoot, "BusinessRejectRefID", BusinessRejectRefID)
        XMLUtil.SaveAttribute(loRoot, "BusinessRejectReason", BusinessRejectReason)
        XMLUtil.SaveAttribute(loRoot, "Text", Text)
        XMLUtil.SaveAttribute(loRoot, "ManualOrderIndicator", ManualOrderIndicator)

        Return loRoot.OuterXml
    End Function

#End Region 'Parse Methods

End Class
