' Defines three LIFFE XDP real-time depth messages, compiled only when T4Message is "40", that
' carry their fields as strings keyed by small numeric tags. Each class works the same way.
' BuildMessageBytes appends the base header, then tag/value pairs, to a StringBuilder and returns
' ASCII bytes. ParseTag receives one tag and its value and fills the matching field.
' BuildMessageXML renders the same fields as attributes and child elements. Repeating groups are
' written as a count tag followed by one block of tags per entry; ParseTag ignores the count and
' starts an entry on each block's first tag, so it depends on the tag order BuildMessageBytes
' writes.
#If T4Message = "40" Then
''' <summary>
''' A settlement price message: header fields plus a list of per-instrument price updates, all held
''' as unconverted strings.
''' </summary>
Public Class MsgLiffeXDPSettlementPrices
    Inherits MsgLiffeXDPRealTimeBase

    Public SourceTime As String
    Public InfoBlockType As String
    Public InfoBlock As String
    Public UpdateType As String
    ''' <summary>
    ''' Grows by one entry for each tag 6 seen while parsing; InitMessageData sets it to a new empty
    ''' list.
    ''' </summary>
    Public Updates As List(Of Update)


    ''' <summary>
    ''' One entry of the Updates group, carried by tags 6 to 9 in that order.
    ''' </summary>
    Public Class Update
        Public SymbolIndex As String
        Public SecurityIDSource As String
        Public SecurityID As String
        Public Price As String

    End Class

    Public Sub New()
        MyBase.New(MessageType.LiffeXDPSettlementPrices, MessageCategory.Depth)
    End Sub

    ''' <summary>
    ''' Used for a received payload: the message version and raw bytes go to the base class; the
    ''' parameterless constructor is for building a message to send.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.LiffeXDPSettlementPrices, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Resets the base state first, then every field to an empty string and the group to an empty
    ''' list, so a payload that omits a tag leaves a blank rather than Nothing.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        SourceTime = ""
        InfoBlockType = ""
        InfoBlock = ""
        UpdateType = ""
        Updates = New List(Of Update)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sb As New Text.StringBuilder
        sb.Append(BaseBuildMessage())

        AddTag(sb, "1", SourceTime)
        AddTag(sb, "2", InfoBlockType)
        AddTag(sb, "3", InfoBlock)
        AddTag(sb, "4", UpdateType)
        ' The count is written for readers of the bytes, but ParseTag skips it. For example, two
        ' updates write tag 5 with 2, then tags 6, 7, 8 and 9 once for each entry.
        AddTag(sb, "5", Updates.Count)
        For Each SettlementPricesData As Update In Updates
            AddTag(sb, "6", SettlementPricesData.SymbolIndex)
            AddTag(sb, "7", SettlementPricesData.SecurityIDSource)
            AddTag(sb, "8", SettlementPricesData.SecurityID)
            AddTag(sb, "9", SettlementPricesData.Price)
        Next

        ' Encoding.ASCII replaces any character outside 7-bit ASCII with '?', so only ASCII values
        ' survive the round trip unchanged.
        Return System.Text.Encoding.ASCII.GetBytes(sb.ToString)
    End Function



    ''' <summary>
    ''' Group tags write into the last Update in the list, so each entry's tag 6 must arrive before
    ''' its tags 7 to 9.
    ''' </summary>
    Protected Overrides Sub ParseTag(ByVal piTag As Integer, ByVal psValue As String)
        Select Case piTag
            Case 1
                SourceTime = psValue
            Case 2
                InfoBlockType = psValue
            Case 3
                InfoBlock = psValue
            Case 4
                UpdateType = psValue
            Case 5 ' Count
            Case 6
                ' Tag 6 is the first tag of each block, so it opens a new Update that tags 7 to 9
                ' then fill.
                Updates.Add(New Update)
                Updates(Updates.Count - 1).SymbolIndex = psValue
            Case 7
                Updates(Updates.Count - 1).SecurityIDSource = psValue
            Case 8
                Updates(Updates.Count - 1).SecurityID = psValue
            Case 9
                Updates(Updates.Count - 1).Price = psValue

            Case Else
                ' An unknown tag with an empty value is ignored. A non-empty one is only traced as
                ' an error, so parsing goes on rather than failing.
                If Not String.IsNullOrEmpty(psValue) Then
                    Trace.WriteLine(String.Format("MsgLiffeXDPSettlementPrices.ParseTag(), Tag={0}, Value={1} not expected for this message.", piTag, psValue), "Error")
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Header attributes come first, then the scalar fields, then one Update child per entry; no
    ''' count is written because the number of children gives it.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim Doc As New System.Xml.XmlDocument
        Dim Root As System.Xml.XmlNode = Doc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        Doc.AppendChild(Root)
        SaveBaseAttributes(Root)
        XMLUtil.SaveAttribute(Root, "SourceTime", SourceTime)
        XMLUtil.SaveAttribute(Root, "InfoBlockType", InfoBlockType)
        XMLUtil.SaveAttribute(Root, "InfoBlock", InfoBlock)
        XMLUtil.SaveAttribute(Root, "UpdateType", UpdateType)
        For Each Update As Update In Updates
            Dim AuctionStatsNode As System.Xml.XmlNode = Doc.CreateNode(Xml.XmlNodeType.Element, "Update", "")
            Root.AppendChild(AuctionStatsNode)
            XMLUtil.SaveAttribute(AuctionStatsNode, "SymbolIndex", Update.SymbolIndex)
            XMLUtil.SaveAttribute(AuctionStatsNode, "SecurityIDSource", Update.SecurityIDSource)
            XMLUtil.SaveAttribute(AuctionStatsNode, "SecurityID", Update.SecurityID)
            XMLUtil.SaveAttribute(AuctionStatsNode, "Price", Update.Price)
        Next
        Return Root.OuterXml
    End Function

End Class

''' <summary>
''' Standing data for a strategy instrument: its identifiers, a list of its own security IDs, and a
''' list of legs, each leg with its own nested security IDs.
''' </summary>
Public Class MsgLiffeXDPStrategyStandingData
    Inherits MsgLiffeXDPRealTimeBase

    ' BeginGen
    Public SourceTime As String
    Public SymbolIndex As String
    Public ExchangeCode As String
    Public ProductCode As String
    Public ExpiryDate As String
    Public ContractType As String
    Public StrategyCode As String
    ''' <summary>
    ''' Top-level identifiers from tags 9 and 10, kept separate from the per-leg identifiers inside
    ''' each Leg.
    ''' </summary>
    Public SecurityIDs As List(Of SecurityID)
    Public Legs As List(Of Leg)

    Public Class SecurityID
        Public SecurityIDSource As String
        Public SecurityID As String
    End Class

    Public Class Leg
        Public LegSymbolIndex As String
        Public LegPrice As String
        Public LegRatio As String
        Public LegRatioScaleCode As String
        Public LegBuySell As String
        ''' <summary>
        ''' Created along with the Leg, so a leg added while parsing can take nested security IDs at
        ''' once.
        ''' </summary>
        Public LegSecurityIDs As New List(Of SecurityID)
    End Class

    ' EndGen

    Public Sub New()
        MyBase.New(MessageType.LiffeXDPStrategyStandingData, MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.LiffeXDPStrategyStandingData, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        SourceTime = ""
        SymbolIndex = ""
        ExchangeCode = ""
        ProductCode = ""
        ExpiryDate = ""
        ContractType = ""
        StrategyCode = ""
        SecurityIDs = New List(Of SecurityID)
        Legs = New List(Of Leg)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sb As New Text.StringBuilder
        sb.Append(BaseBuildMessage())

        ' BeginGen
        AddTag(sb, "1", SourceTime)
        AddTag(sb, "2", SymbolIndex)
        AddTag(sb, "3", ExchangeCode)
        AddTag(sb, "4", ProductCode)
        AddTag(sb, "5", ExpiryDate)
        AddTag(sb, "6", ContractType)
        AddTag(sb, "7", StrategyCode)
        ' Two groups are nested. Tag 8 counts the top-level IDs and tag 11 counts the legs, and
        ' each leg writes tag 17 with its own ID count before its tag 18/19 pairs. For example,
        ' one leg with two IDs writes tags 12 to 16, then 17 with 2, then 18, 19, 18, 19.
        AddTag(sb, "8", SecurityIDs.Count)
        For Each SecurityID As SecurityID In SecurityIDs
            AddTag(sb, "9", SecurityID.SecurityIDSource)
            AddTag(sb, "10", SecurityID.SecurityID)
        Next
        AddTag(sb, "11", Legs.Count)
        For Each Leg As Leg In Legs
            AddTag(sb, "12", Leg.LegSymbolIndex)
            AddTag(sb, "13", Leg.LegPrice)
            AddTag(sb, "14", Leg.LegRatio)
            AddTag(sb, "15", Leg.LegRatioScaleCode)
            AddTag(sb, "16", Leg.LegBuySell)
            AddTag(sb, "17", Leg.LegSecurityIDs.Count)
            For Each LegSecurityID As SecurityID In Leg.LegSecurityIDs
                AddTag(sb, "18", LegSecurityID.SecurityIDSource)
                AddTag(sb, "19", LegSecurityID.SecurityID)
            Next
        Next

        ' EndGen

        Return System.Text.Encoding.ASCII.GetBytes(sb.ToString)
    End Function

    ''' <summary>
    ''' Tag 9 starts a top-level ID, tag 12 a leg and tag 18 a leg ID; every other group tag writes
    ''' to the newest item. Tags 18 and 19 therefore land on the most recently started leg and need
    ''' a tag 12 before them.
    ''' </summary>
    Protected Overrides Sub ParseTag(ByVal piTag As Integer, ByVal psValue As String)
        Select Case piTag

            ' BeginGen
            Case 1
                SourceTime = psValue
            Case 2
                SymbolIndex = psValue
            Case 3
                ExchangeCode = psValue
            Case 4
                ProductCode = psValue
            Case 5
                ExpiryDate = psValue
            Case 6
                ContractType = psValue
            Case 7
                StrategyCode = psValue
            Case 8
                ' Count
            Case 9
                SecurityIDs.Add(New SecurityID)
                SecurityIDs(SecurityIDs.Count - 1).SecurityIDSource = psValue
            Case 10
                SecurityIDs(SecurityIDs.Count - 1).SecurityID = psValue
            Case 11
                ' Count
            Case 12
                Legs.Add(New Leg)
                Legs(Legs.Count - 1).LegSymbolIndex = psValue
            Case 13
                Legs(Legs.Count - 1).LegPrice = psValue
            Case 14
                Legs(Legs.Count - 1).LegRatio = psValue
            Case 15
                Legs(Legs.Count - 1).LegRatioScaleCode = psValue
            Case 16
                Legs(Legs.Count - 1).LegBuySell = psValue
            Case 17
                'Count
            Case 18
                ' Appends to the newest leg's own list; the long index on the next line picks that
                ' leg's last ID.
                Legs(Legs.Count - 1).LegSecurityIDs.Add(New SecurityID)
                Legs(Legs.Count - 1).LegSecurityIDs(Legs(Legs.Count - 1).LegSecurityIDs.Count - 1).SecurityIDSource = psValue
            Case 19
                Legs(Legs.Count - 1).LegSecurityIDs(Legs(Legs.Count - 1).LegSecurityIDs.Count - 1).SecurityID = psValue

                ' EndGen

            Case Else
                If Not String.IsNullOrEmpty(psValue) Then
                    Trace.WriteLine(String.Format("MsgLiffeXDPStrategyStandingData.ParseTag(), Tag={0}, Value={1} not expected for this message.", piTag, psValue), "Error")
                End If
        End Select

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim Doc As New System.Xml.XmlDocument
        Dim Root As System.Xml.XmlNode = Doc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        Doc.AppendChild(Root)
        SaveBaseAttributes(Root)
        XMLUtil.SaveAttribute(Root, "SourceTime", SourceTime)
        XMLUtil.SaveAttribute(Root, "SymbolIndex", SymbolIndex)
        XMLUtil.SaveAttribute(Root, "ExchangeCode", ExchangeCode)
        XMLUtil.SaveAttribute(Root, "ProductCode", ProductCode)
        XMLUtil.SaveAttribute(Root, "ExpiryDate", ExpiryDate)
        XMLUtil.SaveAttribute(Root, "ContractType", ContractType)
        XMLUtil.SaveAttribute(Root, "StrategyCode", StrategyCode)

        ' BeginGen
        For Each SecurityID As SecurityID In SecurityIDs
            Dim SecurityIDNode As System.Xml.XmlNode = Doc.CreateNode(Xml.XmlNodeType.Element, "SecurityID", "")
            Root.AppendChild(SecurityIDNode)
            XMLUtil.SaveAttribute(SecurityIDNode, "SecurityIDSource", SecurityID.SecurityIDSource)
            XMLUtil.SaveAttribute(SecurityIDNode, "SecurityID", SecurityID.SecurityID)
        Next
        For Each Leg As Leg In Legs
            Dim LegNode As System.Xml.XmlNode = Doc.CreateNode(Xml.XmlNodeType.Element, "Leg", "")
            Root.AppendChild(LegNode)
            XMLUtil.SaveAttribute(LegNode, "LegSymbolIndex", Leg.LegSymbolIndex)
            XMLUtil.SaveAttribute(LegNode, "LegPrice", Leg.LegPrice)
            XMLUtil.SaveAttribute(LegNode, "LegRatio", Leg.LegRatio)
            XMLUtil.SaveAttribute(LegNode, "LegRatioScaleCode", Leg.LegRatioScaleCode)
            XMLUtil.SaveAttribute(LegNode, "LegBuySell", Leg.LegBuySell)
            For Each LegSecurityID As SecurityID In Leg.LegSecurityIDs
                Dim LegSecurityIDNode As System.Xml.XmlNode = Doc.CreateNode(Xml.XmlNodeType.Element, "LegSecurityID", "")
                LegNode.AppendChild(LegSecurityIDNode)
                XMLUtil.SaveAttribute(LegSecurityIDNode, "SecurityIDSource", LegSecurityID.SecurityIDSource)
                XMLUtil.SaveAttribute(LegSecurityIDNode, "SecurityID", LegSecurityID.SecurityID)
            Next
        Next

        ' EndGen

        Return Root.OuterXml
    End Function

End Class

''' <summary>
''' Value-added parameters for one instrument: its identifiers and source time plus a list of
''' updates, each holding an update type, price and volume as strings.
''' </summary>
Public Class MsgLiffeXDPValueAddedParameters
    Inherits MsgLiffeXDPRealTimeBase

    Public SymbolIndex As String
    Public SecurityIDSource As String
    Public SecurityID As String
    Public SourceTime As String
    Public Updates As List(Of Update)


    Public Class Update
        Public UpdateType As String
        Public Price As String
        Public Volume As String

    End Class

    Public Sub New()
        MyBase.New(MessageType.LiffeXDPValueAddedParameters, MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.LiffeXDPValueAddedParameters, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        SymbolIndex = ""
        SecurityIDSource = ""
        SecurityID = ""
        SourceTime = ""
        Updates = New List(Of Update)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sb As New Text.StringBuilder
        sb.Append(BaseBuildMessage())

        AddTag(sb, "1", SymbolIndex)
        AddTag(sb, "2", SecurityIDSource)
        AddTag(sb, "3", SecurityID)
        AddTag(sb, "4", SourceTime)
        ' As in the other messages, the count is only informational; on parse each entry is opened
        ' by its tag 6.
        AddTag(sb, "5", Updates.Count)
        For Each ParameterData As Update In Updates
            AddTag(sb, "6", ParameterData.UpdateType)
            AddTag(sb, "7", ParameterData.Price)
            AddTag(sb, "8", ParameterData.Volume)
        Next

        Return System.Text.Encoding.ASCII.GetBytes(sb.ToString)
    End Function

    ''' <summary>
    ''' Tags 7 and 8 write to the last Update, so each entry's tag 6 must arrive first; an Update
    ''' with no tag 6 cannot be rebuilt.
    ''' </summary>
    Protected Overrides Sub ParseTag(ByVal piTag As Integer, ByVal psValue As String)
        Select Case piTag
            Case 1
                SymbolIndex = psValue
            Case 2
                SecurityIDSource = psValue
            Case 3
                SecurityID = psValue
            Case 4
                SourceTime = psValue
            Case 5 ' Count
            Case 6
                Updates.Add(New Update)
                Updates(Updates.Count - 1).UpdateType = psValue
            Case 7
                Updates(Updates.Count - 1).Price = psValue
            Case 8
                Updates(Updates.Count - 1).Volume = psValue

            Case Else
                If Not String.IsNullOrEmpty(psValue) Then
                    Trace.WriteLine(String.Format("MsgLiffeXDPValueAddedParameters.ParseTag(), Tag={0}, Value={1} not expected for this message.", piTag, psValue), "Error")
                End If
        End Select

    End Sub

    ''' <summary>
    ''' The Updates group appears only as Update child elements, after the scalar attributes.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim Doc As New System.Xml.XmlDocument
        Dim Root As System.Xml.XmlNode = Doc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        Doc.AppendChild(Root)
        SaveBaseAttributes(Root)
        XMLUtil.SaveAttribute(Root, "SymbolIndex", SymbolIndex)
        XMLUtil.SaveAttribute(Root, "SecurityIDSource", SecurityIDSource)
        XMLUtil.SaveAttribute(Root, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(Root, "SourceTime", SourceTime)
        For Each Update As Update In Updates
            Dim UpdateNode As System.Xml.XmlNode = Doc.CreateNode(Xml.XmlNodeType.Element, "Update", "")
            Root.AppendChild(UpdateNode)
            XMLUtil.SaveAttribute(UpdateNode, "UpdateType", Update.UpdateType)
            XMLUtil.SaveAttribute(UpdateNode, "Price", Update.Price)
            XMLUtil.SaveAttribute(UpdateNode, "Volume", Update.Volume)
        Next
        Return Root.OuterXml
    End Function

End Class
#End If
