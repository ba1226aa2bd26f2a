' Carries a security definition between binary, object and XML forms. Scalar properties and a list
' of Leg objects hold the data. InitMessageData sets them to empty defaults, BuildMessageBytes
' writes them in a fixed order, and ParseMessageBytes reads them back in that same order using a
' running byte index. BuildMessageXML renders them as attributes on a root element, with one child
' element per leg. The write and read sequences must be kept in step, because adding, removing or
' reordering a field on one side shifts every later offset on the other.
Imports System.Xml
Public Class MsgCBOECSMSecurityDefinition
    Inherits MsgCBOECSM
    '***************************************************************************
    ' Class MsgCBOECSMSecurityDefinition define internal distribution 
    ' message format
    '*************************************************************************
    ' define and assign message type version
    Const mciMessageVersion As Int16 = 1

    Public Property SecurityType As String
    Public Property SecurityExchange As String
    Public Property Symbol As String
    Public Property TargetLocationID As String
    Public Property ClassKey As Int32
    Public Property SecurityID As Int32
    Public Property MaturityDate As Int64
    Public Property PriceType As Int32
    Public Property StrikePrice As Decimal
    Public Property PutOrCall As Int32
    Public Property MinimumStrikePriceFraction As Decimal
    Public Property MaxStrikePrice As Decimal
    Public Property PremiumBreakPoint As Decimal
    Public Property MinimumAbovePremiumFraction As Decimal
    Public Property MinimumBelowPremiumFraction As Decimal
    Public Property ExerciseStyle As Int32
    Public Property CurrencyCode As String
    Public Property UnderlyingSymbol As String
    Public Property UnderlyingType As String
    Public Property ContractSize As Int32
    ''' <summary>
    ''' Legs is a public field, not a property. InitMessageData and ParseMessageBytes each replace
    ''' it with a fresh list, so a reference taken before a parse still points at the old list.
    ''' </summary>
    Public Legs As List(Of Leg)

    ''' <summary>
    ''' Builds an empty message for filling in and sending; unlike the byte constructor, it
    ''' registers under MessageCategory.Misc.
    ''' </summary>
    Public Sub New()
        ' create message
        MyBase.New(MessageType.CBOECSMSecurityDefinition, MessageCategory.Misc, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Builds a message from received bytes; the two True flags go straight to the base, and their
    ''' effect is decided there.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        ' create message
        MyBase.New(MessageType.CBOECSMSecurityDefinition, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)

    End Sub

    ''' <summary>
    ''' Defaults are empty strings, zeros and an empty Legs list, so BuildMessageBytes and
    ''' BuildMessageXML can run on a message that has never been filled in.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ' fill defaults
        Me.SecurityType = ""
        Me.SecurityExchange = ""
        Me.Symbol = ""
        Me.TargetLocationID = ""
        Me.ClassKey = 0
        Me.SecurityID = 0
        Me.MaturityDate = 0
        Me.PriceType = 0
        Me.StrikePrice = 0
        Me.PutOrCall = 0
        Me.MinimumStrikePriceFraction = 0
        Me.MaxStrikePrice = 0
        Me.PremiumBreakPoint = 0
        Me.MinimumAbovePremiumFraction = 0
        Me.MinimumBelowPremiumFraction = 0
        Me.ExerciseStyle = 0
        Me.CurrencyCode = ""
        Me.UnderlyingSymbol = ""
        Me.UnderlyingType = ""
        Me.ContractSize = 0
        Me.Legs = New List(Of Leg)

    End Sub

    ''' <summary>
    ''' Fields must be written in exactly the order ParseMessageBytes reads them. On the reading
    ''' side, EncodeString output is a one-byte length plus text, EncodeSBString and EncodeUint8 are
    ''' one byte, EncodeUint32 is four, EncodeUInt64 is eight and EncodeDecimal is five.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As New IO.MemoryStream()
        Dim oWriter As New IO.BinaryWriter(oStream)
        ' write security type data
        EncodeString(Me.SecurityType, oWriter)
        ' ParseMessageBytes reads exactly one byte here with no length prefix, so only a single
        ' character comes back.
        EncodeSBString(Me.SecurityExchange, oWriter)
        EncodeString(Me.Symbol, oWriter)
        EncodeString(Me.TargetLocationID, oWriter)
        EncodeUint32(Me.ClassKey, oWriter)
        EncodeUint32(Me.SecurityID, oWriter)
        EncodeUInt64(Me.MaturityDate, oWriter)
        EncodeUint8(Me.PriceType, oWriter)
        EncodeDecimal(Me.StrikePrice, oWriter)
        EncodeUint8(Me.PutOrCall, oWriter)
        EncodeDecimal(Me.MinimumStrikePriceFraction, oWriter)
        EncodeDecimal(Me.MaxStrikePrice, oWriter)
        EncodeDecimal(Me.PremiumBreakPoint, oWriter)
        EncodeDecimal(Me.MinimumAbovePremiumFraction, oWriter)
        EncodeDecimal(Me.MinimumBelowPremiumFraction, oWriter)
        EncodeUint8(Me.ExerciseStyle, oWriter)
        EncodeString(Me.CurrencyCode, oWriter)
        EncodeString(Me.UnderlyingSymbol, oWriter)
        EncodeString(Me.UnderlyingType, oWriter)
        EncodeUint32(Me.ContractSize, oWriter)
        ' The leg count is read back from one byte, so more than 255 legs cannot round-trip; each
        ' leg then takes 9 bytes: two 4-byte integers and a one-byte side.
        EncodeUint8(Legs.Count, oWriter)
        For Each oLeg In Me.Legs
            EncodeUint32(oLeg.LegRatioQty, oWriter)
            EncodeUint32(oLeg.LegSecurityID, oWriter)
            EncodeSBString(oLeg.LegSide, oWriter)
        Next

        Return oStream.ToArray()
    End Function

    ''' <summary>
    ''' Walks pbData with iIndex, advancing by each field's width. A truncated buffer raises an
    ''' index error partway through, after earlier properties have already been assigned.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim iIndex As Integer = 0
        ' extract security type
        Me.SecurityType = System.Text.Encoding.ASCII.GetString(pbData, iIndex + 1, pbData(iIndex))
        iIndex += pbData(iIndex) + 1

        Me.SecurityExchange = System.Text.Encoding.ASCII.GetString(pbData, iIndex, 1)
        iIndex += 1

        Me.Symbol = System.Text.Encoding.ASCII.GetString(pbData, iIndex + 1, pbData(iIndex))
        iIndex += pbData(iIndex) + 1

        Me.TargetLocationID = System.Text.Encoding.ASCII.GetString(pbData, iIndex + 1, pbData(iIndex))
        iIndex += pbData(iIndex) + 1

        ' From here through ExerciseStyle the block is a fixed 49 bytes: 4+4+8, then 1, 5 and 1,
        ' then five 5-byte decimals, then 1.
        Me.ClassKey = DecodeUint32(pbData, iIndex)
        iIndex += 4

        Me.SecurityID = DecodeUint32(pbData, iIndex)
        iIndex += 4

        Me.MaturityDate = DecodeUint64(pbData, iIndex)
        iIndex += 8

        ' PriceType, PutOrCall and ExerciseStyle are single raw bytes, so only values 0 to 255
        ' survive a round trip.
        Me.PriceType = pbData(iIndex)
        iIndex += 1

        Me.StrikePrice = DecodeDecimal(pbData, iIndex)
        ' Each decimal takes five bytes on the wire; a wrong width here would misalign every
        ' following field.
        iIndex += 5

        Me.PutOrCall = pbData(iIndex)
        iIndex += 1

        Me.MinimumStrikePriceFraction = DecodeDecimal(pbData, iIndex)
        iIndex += 5

        Me.MaxStrikePrice = DecodeDecimal(pbData, iIndex)
        iIndex += 5

        Me.PremiumBreakPoint = DecodeDecimal(pbData, iIndex)
        iIndex += 5

        Me.MinimumAbovePremiumFraction = DecodeDecimal(pbData, iIndex)
        iIndex += 5

        Me.MinimumBelowPremiumFraction = DecodeDecimal(pbData, iIndex)
        iIndex += 5

        Me.ExerciseStyle = pbData(iIndex)
        iIndex += 1

        Me.CurrencyCode = System.Text.Encoding.ASCII.GetString(pbData, iIndex + 1, pbData(iIndex))
        iIndex += pbData(iIndex) + 1

        Me.UnderlyingSymbol = System.Text.Encoding.ASCII.GetString(pbData, iIndex + 1, pbData(iIndex))
        iIndex += pbData(iIndex) + 1

        Me.UnderlyingType = System.Text.Encoding.ASCII.GetString(pbData, iIndex + 1, pbData(iIndex))
        iIndex += pbData(iIndex) + 1

        Me.ContractSize = DecodeUint32(pbData, iIndex)
        iIndex += 4

        ' A count byte of zero leaves Legs empty and ends the parse; each leg advances iIndex by
        ' 9.
        Dim iNumLegs As Integer = pbData(iIndex)
        iIndex += 1
        Me.Legs = New List(Of Leg)
        For i As Integer = 0 To iNumLegs - 1
            Dim iLegRatioQty As Int32 = DecodeUint32(pbData, iIndex)
            iIndex += 4
            Dim iLegSecurityID As Int32 = DecodeUint32(pbData, iIndex)
            iIndex += 4
            Dim sLegSide As String = System.Text.Encoding.ASCII.GetString(pbData, iIndex, 1)
            iIndex += 1
            Me.Legs.Add(New Leg(iLegRatioQty, iLegSecurityID, sLegSide))
        Next

    End Sub

    ''' <summary>
    ''' Builds one root element named after MessageType, with every scalar as an attribute and a Leg
    ''' child per entry in list order.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        ' create base document and root element
        Dim oXMLDoc As New XmlDocument()
        Dim oRoot As XmlNode = oXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        oXMLDoc.AppendChild(oRoot)

        XMLUtil.SaveAttribute(oRoot, "SecurityType", Me.SecurityType)
        XMLUtil.SaveAttribute(oRoot, "SecurityExchange", Me.SecurityExchange)
        XMLUtil.SaveAttribute(oRoot, "Symbol", Me.Symbol)
        XMLUtil.SaveAttribute(oRoot, "TargetLocationID", Me.TargetLocationID)
        XMLUtil.SaveAttribute(oRoot, "ClassKey", Me.ClassKey)
        XMLUtil.SaveAttribute(oRoot, "SecurityID", Me.SecurityID)
        XMLUtil.SaveAttribute(oRoot, "MaturityDate", Me.MaturityDate)
        XMLUtil.SaveAttribute(oRoot, "PriceType", Me.PriceType)
        XMLUtil.SaveAttribute(oRoot, "StrikePrice", Me.StrikePrice)
        XMLUtil.SaveAttribute(oRoot, "PutOrCall", Me.PutOrCall)
        XMLUtil.SaveAttribute(oRoot, "MinimumStrikePriceFraction", Me.MinimumStrikePriceFraction)
        XMLUtil.SaveAttribute(oRoot, "MaxStrikePrice", Me.MaxStrikePrice)
        XMLUtil.SaveAttribute(oRoot, "PremiumBreakPoint", Me.PremiumBreakPoint)
        ' These attribute names drop the Fraction suffix of the property names, so readers of the
        ' XML see MinimumAbovePremium and MinimumBelowPremium.
        XMLUtil.SaveAttribute(oRoot, "MinimumAbovePremium", Me.MinimumAbovePremiumFraction)
        XMLUtil.SaveAttribute(oRoot, "MinimumBelowPremium", Me.MinimumBelowPremiumFraction)
        XMLUtil.SaveAttribute(oRoot, "ExerciseStyle", Me.ExerciseStyle)
        XMLUtil.SaveAttribute(oRoot, "CurrencyCode", Me.CurrencyCode)
        XMLUtil.SaveAttribute(oRoot, "UnderlyingSymbol", Me.UnderlyingSymbol)
        XMLUtil.SaveAttribute(oRoot, "UnderlyingType", Me.UnderlyingType)
        XMLUtil.SaveAttribute(oRoot, "ContractSize", Me.ContractSize)
        For Each oLeg In Me.Legs
            Dim oEntryNode As XmlNode = oXMLDoc.CreateNode(XmlNodeType.Element, "Leg", "")
            oRoot.AppendChild(oEntryNode)
            XMLUtil.SaveAttribute(oEntryNode, "LegRatioQty", oLeg.LegRatioQty)
            XMLUtil.SaveAttribute(oEntryNode, "LegSecurityID", oLeg.LegSecurityID)
            XMLUtil.SaveAttribute(oEntryNode, "LegSide", oLeg.LegSide)
        Next
        '   return XML string
        Return oRoot.OuterXml()

    End Function

    ''' <summary>
    ''' Leg is one component carried in Legs: a ratio quantity, that leg's own security ID and a
    ''' side string, all set once by the constructor.
    ''' </summary>
    Public Class Leg
        Public Property LegRatioQty As Int32
        Public Property LegSecurityID As Int32
        Public Property LegSide As String

        Public Sub New(ByVal piLegRatioQty As Int32, ByVal piLegSecurityID As Int32, ByVal psLegSide As String)
            Me.LegRatioQty = piLegRatioQty
            Me.LegSecurityID = piLegSecurityID
            Me.LegSide = psLegSide

        End Sub
    End Class
End Class
