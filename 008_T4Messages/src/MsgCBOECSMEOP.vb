Imports System.Xml
Imports System.IO

''' <summary>
''' Body is 19 bytes: ClassKey, SecurityID and EOS as 4-byte integers, EOP as a decimal the
''' parser steps over as 5 bytes, then Type and LegMarket as one byte each.
''' </summary>
Public Class MsgCBOECSMEOP
    Inherits MsgCBOECSM

#Region " Message properties "
    Private Const mciMessageVersion As Int16 = 1

    Public Property ClassKey As Integer
    Public Property SecurityID As Integer
    Public Property EOP As Decimal
    Public Property EOS As Integer

    Public Property Type As Integer
    Public Property LegMarket As Integer

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Create the message to be filled before sending.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.CBOECSMEOP, MessageCategory.Misc, mciMessageVersion)
    End Sub
    ''' <summary>
    ''' Process a received message
    ''' </summary>
    ''' <param name="piMessageVersion">Version of message to use when parsing</param>
    ''' <param name="pbData">Data containing the message</param>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.CBOECSMEOP, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

#End Region
#Region " Public Methods "
    ''' <summary>
    ''' Initialize the message members to defaults
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Me.ClassKey = 0
        Me.SecurityID = 0
        Me.EOP = 0
        Me.EOS = 0
        Me.Type = 0
        Me.LegMarket = 0
    End Sub

    ''' <summary>
    ''' Build the message from the message members
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        ' Fields are written in the exact order ParseMessageBytes reads them. Nothing on the
        ' wire marks field boundaries, so moving or resizing one field shifts every field
        ' after it.
        Dim oStream As MemoryStream = New MemoryStream()
        Dim oBinaryWriter As BinaryWriter = New BinaryWriter(oStream)

        ' Save the message data
        MsgCBOECSM.EncodeUint32(Me.ClassKey, oBinaryWriter)
        MsgCBOECSM.EncodeUint32(Me.SecurityID, oBinaryWriter)
        MsgCBOECSM.EncodeDecimal(Me.EOP, oBinaryWriter)
        MsgCBOECSM.EncodeUint32(Me.EOS, oBinaryWriter)
        MsgCBOECSM.EncodeUint8(Me.Type, oBinaryWriter)
        MsgCBOECSM.EncodeUint8(Me.LegMarket, oBinaryWriter)

        BuildMessageBytes = oStream.ToArray()
    End Function

    ''' <summary>
    ''' Parse the message into the message members
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim iPos As Integer = 0

        ' Offsets are fixed at 0, 4, 8, 13, 17 and 18. A body shorter than 19 bytes throws
        ' when reading past the end, and fields read before that point stay set. Bytes after
        ' the 19th are ignored.
        Me.ClassKey = Convert.ToInt32(MsgCBOECSM.DecodeUint32(pbData, iPos))
        iPos += 4
        Me.SecurityID = Convert.ToInt32(MsgCBOECSM.DecodeUint32(pbData, iPos))
        iPos += 4
        ' The parser takes the price as 5 bytes. This step must match the width EncodeDecimal
        ' writes.
        Me.EOP = MsgCBOECSM.DecodeDecimal(pbData, iPos)
        iPos += 5
        Me.EOS = Convert.ToInt32(MsgCBOECSM.DecodeUint32(pbData, iPos))
        iPos += 4
        ' Type and LegMarket are each read as a single byte, so parsed values are always 0 to
        ' 255.
        Me.Type = Convert.ToInt32(pbData(iPos))
        iPos += 1
        Me.LegMarket = Convert.ToInt32(pbData(iPos))
        iPos += 1
    End Sub
    ''' <summary>
    ''' Build the message XML from the message members
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As XmlDocument = New XmlDocument()
        Dim oXmlMsg As XmlNode = oXmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        oXmlDoc.AppendChild(oXmlMsg)

        XMLUtil.SaveAttribute(oXmlMsg, "ClassKey", Me.ClassKey)
        XMLUtil.SaveAttribute(oXmlMsg, "SecurityID", Me.SecurityID)
        XMLUtil.SaveAttribute(oXmlMsg, "EOP", Me.EOP)
        XMLUtil.SaveAttribute(oXmlMsg, "EOS", Me.EOS)
        XMLUtil.SaveAttribute(oXmlMsg, "Type", Me.Type)
        XMLUtil.SaveAttribute(oXmlMsg, "LegMarket", Me.LegMarket)

        BuildMessageXML = oXmlMsg.OuterXml
    End Function

#End Region
End Class
