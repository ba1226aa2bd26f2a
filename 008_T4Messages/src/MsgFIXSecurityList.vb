''' <summary>
''' Holds a FIX security list. It has top-level request and result fields plus a list of symbols;
''' each symbol carries nested groups of strikes, instrument attributes and underlyings, and each
''' underlying holds stipulations and alternate IDs. BuildMessageBytes writes the base text and then
''' the layout for MessageVersion 4 or 5, encoded as ASCII. ParseTag rebuilds the same tree from
''' tags received one per call: it appends a new entry whenever a group's opening tag arrives and
''' otherwise fills the newest entry. For that reason every group written must begin with its
''' opening tag, while the group count tags are accepted but ignored.
''' </summary>
Public Class MsgFIXSecurityList
    Inherits MsgFIXBase

    Public SecurityReqID As String
    Public SecurityResponseID As String
    Public SecurityRequestResult As String
    Public SubscriptionRequestType As String
    Public NoOfMonthlyContracts As String
    ''' <summary>
    ''' Every nested group hangs off a FIXSymbol in this list. ParseTag always fills the last
    ''' element, so the list order is the wire order.
    ''' </summary>
    Public Symbols As List(Of FIXSymbol)
    Public Text As String

    ''' <summary>
    ''' Creates an empty security list tagged with its message type and the Depth category.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.FIXSecurityList, MessageCategory.Depth)
    End Sub

    ''' <summary>
    ''' Passes received bytes to the base constructor, together with the version that selects their
    ''' tag layout.
    ''' </summary>
    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.FIXSecurityList, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Clears the base fields, gives Symbols a new empty list and sets each string to empty, so
    ''' BuildMessageBytes and ParseTag can read Symbols.Count straight away.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()

        Symbols = New List(Of FIXSymbol)
        SecurityReqID = ""
        SecurityResponseID = ""
        SecurityRequestResult = ""
        SubscriptionRequestType = ""
        NoOfMonthlyContracts = ""
        Text = ""
    End Sub

    ''' <summary>
    ''' Writes the base text, then the layout for version 4 or 5; any other version emits the base
    ''' text only. Each symbol starts with 55 and each nested entry with its opening tag, matching
    ''' the tags ParseTag uses to start a new entry.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim msBuilder As New Text.StringBuilder
        msBuilder.Append(BaseBuildMessage)

        Select Case MessageVersion
            Case 4
                AddTag(msBuilder, "320", SecurityReqID)
                AddTag(msBuilder, "322", SecurityResponseID)
                AddTag(msBuilder, "560", SecurityRequestResult, True)
                ' LastFragment comes from the base class. It is written only in version 4 and has
                ' no case in ParseTag here.
                AddTag(msBuilder, "893", LastFragment, True)
                AddTag(msBuilder, "10027", NoOfMonthlyContracts, True)
                AddTag(msBuilder, "146", CStr(Symbols.Count))
                For Each row In Symbols
                    AddTag(msBuilder, "55", row.Symbol)
                    AddTag(msBuilder, "15", row.Currency)
                    AddTag(msBuilder, "461", row.CFICode, True)
                    AddTag(msBuilder, "10004", row.PromptType, True)
                    AddTag(msBuilder, "541", row.MaturityDate, True)
                    AddTag(msBuilder, "10000", row.MaturityRollingPrompt, True)
                    AddTag(msBuilder, "10011", row.RollingPromptDate, True)
                    AddTag(msBuilder, "10001", row.MaturityAveragePrompt, True)
                    AddTag(msBuilder, "10026", row.IsMonthlyContract, True)
                    AddTag(msBuilder, "10006", row.SecurityStrikeType, True)
                    AddTag(msBuilder, "202", row.StrikePrice, True)
                    ' When a symbol has no strikes, both the strike group and its 10007 count are
                    ' skipped, so 10007=0 is never sent.
                    If row.Strikes.Count > 0 Then
                        AddTag(msBuilder, "10007", CStr(row.Strikes.Count))
                        For Each row2 In row.Strikes
                            AddTag(msBuilder, "10008", row2.StrikeLowLimit)
                            AddTag(msBuilder, "10009", row2.StrikeGradation, True)
                        Next
                    End If
                Next
                ' Text is written after the whole symbol list, but ParseTag treats 58 as a
                ' top-level field, so its position does not matter on input.
                AddTag(msBuilder, "58", Text, True)
            ' Version 5 always writes the 870, 711 and 457 counts, even when they are zero, but
            ' writes 887 only for underlyings that have stipulations.
            Case 5
                AddTag(msBuilder, "320", SecurityReqID)
                AddTag(msBuilder, "560", SecurityRequestResult)
                AddTag(msBuilder, "146", CStr(Symbols.Count))
                For Each row In Symbols
                    AddTag(msBuilder, "55", row.Symbol)
                    AddTag(msBuilder, "48", row.SecurityID)
                    AddTag(msBuilder, "460", row.Product)
                    AddTag(msBuilder, "167", row.SecurityType)
                    AddTag(msBuilder, "762", row.SecuritySubType, True)
                    AddTag(msBuilder, "541", row.MaturityDate)
                    AddTag(msBuilder, "202", row.StrikePrice)
                    AddTag(msBuilder, "969", row.MinPriceIncrement)
                    AddTag(msBuilder, "996", row.UnitofMeasure)
                    AddTag(msBuilder, "1482", row.OptPayoutType)
                    AddTag(msBuilder, "1199", row.CapPrice)
                    AddTag(msBuilder, "1200", row.FloorPrice)
                    AddTag(msBuilder, "107", row.SecurityDesc)
                    AddTag(msBuilder, "22", row.SecurityIDSource)

                    AddTag(msBuilder, "870", CStr(row.InstAttribs.Count))
                    For Each row2 In row.InstAttribs
                        AddTag(msBuilder, "871", row2.InstAttribType)
                        AddTag(msBuilder, "872", row2.InstAttribValue)
                    Next

                    AddTag(msBuilder, "711", CStr(row.Underlyings.Count))
                    For Each row2 In row.Underlyings
                        AddTag(msBuilder, "311", row2.UnderlyingSymbol)
                        AddTag(msBuilder, "313", row2.UnderlyingMaturityMonthYear)

                        If row2.UnderlyingStips.Count > 0 Then
                            AddTag(msBuilder, "887", CStr(row2.UnderlyingStips.Count))
                            For Each row3 In row2.UnderlyingStips
                                AddTag(msBuilder, "888", row3.UnderlyingStipType)
                                AddTag(msBuilder, "889", row3.UnderlyingStipValue)
                            Next
                        End If

                        AddTag(msBuilder, "457", CStr(row2.UnderlyingSecurityAltID.Count))
                        For Each row3 In row2.UnderlyingSecurityAltID
                            AddTag(msBuilder, "458", row3.SecurityAltID)
                            AddTag(msBuilder, "459", row3.SecurityAltIDSource)
                        Next
                    Next

                    ' Currency comes after the underlyings. On input it still lands on this
                    ' symbol, because underlying tags never add a symbol.
                    AddTag(msBuilder, "15", row.Currency)
                Next
                ' Written after the last symbol, but ParseTag treats it as a top-level field.
                AddTag(msBuilder, "263", SubscriptionRequestType)
        End Select

        Return System.Text.Encoding.ASCII.GetBytes(msBuilder.ToString)
    End Function

    ''' <summary>
    ''' Returns True when the tag was stored and False for any unknown tag. Symbol-level and nested
    ''' tags write into the last symbol, so in the input they must follow a 55.
    ''' </summary>
    Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean
        Select Case piTag
            Case 320 'SecurityReqID
                SecurityReqID = psValue
            Case 322 'SecurityResponseID
                SecurityResponseID = psValue
            Case 560 'SecurityRequestResult
                SecurityRequestResult = psValue
            Case 263 'SubscriptionRequestType
                SubscriptionRequestType = psValue

            Case 10027 'NoOfMonthlyContracts
                NoOfMonthlyContracts = psValue


            ' The group counts (146 here, and 870, 711, 457, 887 and 10007 below) are accepted but
            ' ignored. List sizes come from counting opening tags instead.
            Case 146 'NoRelatedSym

            ' 55 opens a symbol entry, so each 55 adds a new FIXSymbol and never overwrites an
            ' earlier one.
            Case 55 'Symbol
                Symbols.Add(New FIXSymbol)
                Symbols(Symbols.Count - 1).Symbol = psValue
            Case 461 'CFICode
                Symbols(Symbols.Count - 1).CFICode = psValue
            Case 10004 'PromptType
                Symbols(Symbols.Count - 1).PromptType = psValue
            Case 541 'MaturityDate
                Symbols(Symbols.Count - 1).MaturityDate = psValue
            Case 10000 'MaturityRollingPrompt
                Symbols(Symbols.Count - 1).MaturityRollingPrompt = psValue
            Case 10011 'RollingPromptDate
                Symbols(Symbols.Count - 1).RollingPromptDate = psValue
            Case 10001 'MaturityAveragePrompt
                Symbols(Symbols.Count - 1).MaturityAveragePrompt = psValue
            Case 10026 'IsMonthlyContract
                Symbols(Symbols.Count - 1).IsMonthlyContract = psValue
            Case 10006 'SecurityStrikeType
                Symbols(Symbols.Count - 1).SecurityStrikeType = psValue
            Case 202 'StrikePrice
                Symbols(Symbols.Count - 1).StrikePrice = psValue

            ' The version 5 symbol fields follow the same rule: each one fills the symbol opened
            ' by the latest 55.
            Case 48 'SecurityID
                Symbols(Symbols.Count - 1).SecurityID = psValue
            Case 460 'Product
                Symbols(Symbols.Count - 1).Product = psValue
            Case 167 'SecurityType
                Symbols(Symbols.Count - 1).SecurityType = psValue
            Case 762 'SecuritySubType
                Symbols(Symbols.Count - 1).SecuritySubType = psValue
            Case 969 'MinPriceIncrement
                Symbols(Symbols.Count - 1).MinPriceIncrement = psValue
            Case 996 'UnitofMeasure
                Symbols(Symbols.Count - 1).UnitofMeasure = psValue
            Case 1482 'OptPayoutType
                Symbols(Symbols.Count - 1).OptPayoutType = psValue
            Case 1199 'CapPrice
                Symbols(Symbols.Count - 1).CapPrice = psValue
            Case 1200 'FloorPrice
                Symbols(Symbols.Count - 1).FloorPrice = psValue
            Case 107 'SecurityDesc
                Symbols(Symbols.Count - 1).SecurityDesc = psValue
            Case 15 'Currency
                Symbols(Symbols.Count - 1).Currency = psValue
            Case 22 'SecurityIDSource
                Symbols(Symbols.Count - 1).SecurityIDSource = psValue


            Case 870 'NoInstrAttrib
            ' 871 opens a new instrument attribute on the current symbol, and 872 then fills that
            ' newest attribute.
            Case 871 'InstAttribType
                With Symbols(Symbols.Count - 1)
                    .InstAttribs.Add(New FIXInstAttrib)
                    .InstAttribs(.InstAttribs.Count - 1).InstAttribType = psValue
                End With
            Case 872 'InstAttribValue
                With Symbols(Symbols.Count - 1)
                    .InstAttribs(.InstAttribs.Count - 1).InstAttribValue = psValue
                End With

            Case 711 'NoUnderlyings
            ' 311 opens a new underlying on the current symbol. Example: 55=A, 311=U1, 458=X,
            ' 459=S, 311=U2 gives symbol A with underlying U1 (one alternate ID, X/S) and
            ' underlying U2 (none).
            Case 311 'UnderlyingSymbol
                With Symbols(Symbols.Count - 1)
                    .Underlyings.Add(New FIXUnderlying)
                    .Underlyings(.Underlyings.Count - 1).UnderlyingSymbol = psValue
                End With
            Case 313 'UnderlyingMaturityMonthYear
                With Symbols(Symbols.Count - 1)
                    .Underlyings(.Underlyings.Count - 1).UnderlyingMaturityMonthYear = psValue
                End With

            Case 457 'NoSecurityAltID
            ' Alternate IDs and stipulations attach to the newest underlying of the newest symbol,
            ' so they must arrive after a 311.
            Case 458 'SecurityAltID
                With Symbols(Symbols.Count - 1)
                    With .Underlyings(.Underlyings.Count - 1)
                        .UnderlyingSecurityAltID.Add(New FIXSecurityAltID)
                        .UnderlyingSecurityAltID(.UnderlyingSecurityAltID.Count - 1).SecurityAltID = psValue
                    End With
                End With
            Case 459 'SecurityAltIDSource
                With Symbols(Symbols.Count - 1)
                    With .Underlyings(.Underlyings.Count - 1)
                        .UnderlyingSecurityAltID(.UnderlyingSecurityAltID.Count - 1).SecurityAltIDSource = psValue
                    End With
                End With

            Case 887 'NoUnderlyingStips
            Case 888 'UnderlyingStipType
                With Symbols(Symbols.Count - 1)
                    With .Underlyings(.Underlyings.Count - 1)
                        .UnderlyingStips.Add(New FIXUnderlyingStip)
                        .UnderlyingStips(.UnderlyingStips.Count - 1).UnderlyingStipType = psValue
                    End With
                End With
            Case 889 'UnderlyingStipValue
                With Symbols(Symbols.Count - 1)
                    With .Underlyings(.Underlyings.Count - 1)
                        .UnderlyingStips(.UnderlyingStips.Count - 1).UnderlyingStipValue = psValue
                    End With
                End With

            Case 10007 'NoStrikes
            ' 10008 opens a new strike range on the current symbol, and 10009 fills it.
            Case 10008 'StrikeLowLimit
                With Symbols(Symbols.Count - 1)
                    .Strikes.Add(New FIXStrike)
                    .Strikes(.Strikes.Count - 1).StrikeLowLimit = psValue
                End With
            Case 10009 'StrikeGradation
                With Symbols(Symbols.Count - 1)
                    .Strikes(.Strikes.Count - 1).StrikeGradation = psValue
                End With

            ' Text is top-level and never touches Symbols, so it may arrive before or after the
            ' symbol list.
            Case 58 'Text
                Text = psValue
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Creates a root element named after MessageType and adds the base and top-level attributes.
    ''' Each FIXSymbol then adds its own nested content, and the root's markup is returned.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim msgDoc As New Xml.XmlDocument
        Dim sdNode As Xml.XmlNode
        sdNode = msgDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        msgDoc.AppendChild(sdNode)

        SaveBaseAttributes(sdNode)

        XMLUtil.SaveAttribute(sdNode, "SecurityReqID", SecurityReqID)
        XMLUtil.SaveAttribute(sdNode, "SecurityResponseID", SecurityResponseID)
        XMLUtil.SaveAttribute(sdNode, "SecurityRequestResult", SecurityRequestResult)
        XMLUtil.SaveAttribute(sdNode, "SubscriptionRequestType", SubscriptionRequestType)
        XMLUtil.SaveAttribute(sdNode, "NoOfMonthlyContracts", NoOfMonthlyContracts)
        XMLUtil.SaveAttribute(sdNode, "Text", Text)

        For Each row In Symbols
            row.AddMessageXML(sdNode)
        Next

        Return sdNode.OuterXml
    End Function
End Class
