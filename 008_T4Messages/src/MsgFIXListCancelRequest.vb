Imports System.Text
Imports System.Xml

''' <summary>
''' Instructs a marketplace to delete a list. Delete can be either at a list level or at Quote entry level (as applicable to the market)
''' </summary>
Public Class MsgFIXListCancelRequest
    Inherits MsgFIXBase

    ''' <summary>Unique ID of the list assigned by the Sender. Should be a value not currently used on any other live orders – e.g. a GUID.
    ''' </summary>
    Public ListID As String

    '''	<summary>
    ''' Time of message transmission (always expressed in UTC (Universal Time Coordinated)) GMTTransactTime (60)
    ''' </summary>
    ''' <remarks>eg. YYYYMMDDHH:MM:SS.sss</remarks>
    Public TransactTime As String

    ''' <summary>Date associated with current trading day
    ''' </summary>
    Public TradeDate As String
    ''' <summary>
    ''' Free text sent as tag 58.
    ''' </summary>
    Public Text As String

    ''' <summary>Used to specify the length of the encoded (binary, including Japanese, Chinese, etc.) Text string EncodedText. 
    ''' Must have a corresponding and preceding tag EncodedText.
    ''' </summary>
    Public EncodedTextLength As String

    ''' <summary>
    ''' Encoded (non-ASCII characters) representation of free format text, 
    ''' may be included at end of some administrative and error message (see the Rejection Text section for examples). 
    ''' Must be preceded by EncodedTextLen field and has the same character encoding as the defined by the MessageEncoding (347) field.
    ''' </summary>
    Public EncodedText As String

    ''' <summary>Creates a new instance of the class</summary>
    Public Sub New()
        MyBase.New(MessageType.FIXListCancelRequest, MessageCategory.Order)
    End Sub

    ''' <summary>Creates a new instance of the class using the given data</summary>
    ''' <param name="piMessageVersion">The MessageVersion of the new message</param>
    ''' <param name="pbData">The data to use to initialize the new class</param>
    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.FIXListCancelRequest, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>Initializes the class members</summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()

        ListID = ""
        ' Held as text; the caller supplies it already formatted, and nothing here converts
        ' it.
        TransactTime = ""
        TradeDate = ""
        Text = ""
        EncodedTextLength = ""
        EncodedText = ""
    End Sub

    ''' <summary>Populates MessageBytes from class members</summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lsMessage As New StringBuilder
        lsMessage.Append(BaseBuildMessage())

        Dim loVersion As FIXUtil.FixMessageVersion = MessageVersion

        ' Only T4 gets a body; any other version sends the base header alone.
        Select Case loVersion
            Case FIXUtil.FixMessageVersion.T4
                ' ListID 66 and TransactTime 60 are passed without the True flag, unlike the
                ' tags after them.
                AddTag(lsMessage, "66", ListID)
                AddTag(lsMessage, "60", TransactTime)
                AddTag(lsMessage, "75", TradeDate, True)
                AddTag(lsMessage, "58", Text, True)
                ' EncodedTextLength 354 is written before EncodedText 355, the order the field
                ' comments require; keep them adjacent and in this order.
                AddTag(lsMessage, "354", EncodedTextLength, True)
                AddTag(lsMessage, "355", EncodedText, True)
        End Select

        Return System.Text.Encoding.ASCII.GetBytes(lsMessage.ToString)
    End Function

    Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean
        Select Case piTag
            ' Values are stored as received, with no length or format checks; tags outside
            ' this set return False.
            Case 66 : ListID = psValue
            Case 60 : TransactTime = psValue
            Case 75 : TradeDate = psValue
            Case 58 : Text = psValue
            Case 354 : EncodedTextLength = psValue
            Case 355 : EncodedText = psValue
            Case Else
                Return False
        End Select

        Return True
    End Function

    ''' <summary>Returns the XML containing all data members</summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim loXMLDoc = New XmlDocument
        Dim loNode As XmlNode
        loNode = loXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")

        loXMLDoc.AppendChild(loNode)

        SaveBaseAttributes(loNode)

        XMLUtil.SaveAttribute(loNode, "ListID", Me.ListID)
        XMLUtil.SaveAttribute(loNode, "TransactTime", Me.TransactTime)
        XMLUtil.SaveAttribute(loNode, "TradeDate", Me.TradeDate)
        XMLUtil.SaveAttribute(loNode, "Text", Me.Text)
        XMLUtil.SaveAttribute(loNode, "EncodedTextLength", Me.EncodedTextLength)
        XMLUtil.SaveAttribute(loNode, "EncodedText", Me.EncodedText)

        Return loNode.OuterXml
    End Function

End Class
