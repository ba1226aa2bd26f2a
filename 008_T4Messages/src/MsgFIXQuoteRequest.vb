' Builds, parses and renders a FIX quote request that carries request-level fields and a repeating
' group of FIXSymbol entries. InitMessageData resets the scalar fields and creates the empty
' Symbols list. BuildMessageBytes starts from the base header and appends tags whose set and order
' depend on MessageVersion, then returns the text as ASCII bytes. ParseTag takes one tag at a
' time: a group entry is opened by tag 55, or by tag 48 under EurexEMDI, and later per-symbol tags
' fill that newest entry. BuildMessageXML writes the scalar fields as attributes and has each
' symbol add its own XML.
Imports T4.Utils
Imports System.Xml
Imports System.Text
Public Class MsgFIXQuoteRequest
    Inherits MsgFIXBase

    ''' <summary>
    ''' Request-level values are kept as the raw strings ParseTag receives; OrignatorUserID travels
    ''' in tag 9139, which only the version 2 branch writes.
    ''' </summary>
    Public QuoteReqID As String
    Public MarketSegmentID As String
    Public RegulatoryText As String
    Public ManualOrderIndicator As String
    Public OrignatorUserID As String
    ''' <summary>
    ''' Repeating group of instruments; ParseTag appends to it, and every per-symbol tag updates
    ''' only the last entry, so tag order inside the group decides which entry gets a value.
    ''' </summary>
    Public Symbols As List(Of FIXSymbol)

    Public Sub New()
        MyBase.New(MessageType.FIXQuoteRequest, MessageCategory.Order)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXQuoteRequest, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Symbols is created here, and BuildMessageBytes, ParseTag and BuildMessageXML all dereference
    ''' it, so this reset must have run before any of them.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        Symbols = New List(Of FIXSymbol)

        QuoteReqID = ""
        MarketSegmentID = ""
        RegulatoryText = ""
        ManualOrderIndicator = ""

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim str As StringBuilder
        str = New StringBuilder

        ' Base header tags come first; each version branch below only appends body tags after
        ' them.
        str.Append(BaseBuildMessage())

        Dim fsSymbol As FIXSymbol
        ' A version not listed here produces only the base tags. Example: version 7 with two
        ' symbols yields QuoteReqID, NoRelatedSym=2, then SecurityIDSource, SecurityID and
        ' OrderQty once per symbol.
        Select Case MessageVersion
            Case 3
                ' The group count precedes the entries it counts, and in this branch QuoteReqID
                ' follows the whole group instead of leading it.
                AddTag(str, FIXUtil.Tags.NoRelatedSym, Symbols.Count)
                For Each fsSymbol In Symbols
                    AddTag(str, FIXUtil.Tags.Symbol, fsSymbol.Symbol)
                    AddTag(str, FIXUtil.Tags.OrderQty, fsSymbol.OrderQty)
                    AddTag(str, FIXUtil.Tags.Side, fsSymbol.Side)
                    AddTag(str, FIXUtil.Tags.TransactTime, fsSymbol.TransactTime)
                    AddTag(str, FIXUtil.Tags.SecurityID, fsSymbol.SecurityID)
                    AddTag(str, FIXUtil.Tags.SecurityIDSource, fsSymbol.SecurityIDSource)
                    AddTag(str, FIXUtil.Tags.QuoteType, fsSymbol.QuoteType)

                Next
                AddTag(str, FIXUtil.Tags.QuoteReqID, QuoteReqID)
            Case FIXUtil.FixMessageVersion.EurexEMDI
                AddTag(str, FIXUtil.Tags.QuoteReqID, QuoteReqID)
                AddTag(str, FIXUtil.Tags.ManualOrderIndicator, ManualOrderIndicator)
                AddTag(str, FIXUtil.Tags.NoRelatedSym, Symbols.Count)
                For Each fsSymbol In Symbols
                    AddTag(str, FIXUtil.Tags.Symbol, fsSymbol.Symbol)
                    AddTag(str, FIXUtil.Tags.OrderQty, fsSymbol.OrderQty, True)
                    AddTag(str, FIXUtil.Tags.Side, fsSymbol.Side, True)
                    AddTag(str, FIXUtil.Tags.TransactTime, fsSymbol.TransactTime, True)
                    AddTag(str, FIXUtil.Tags.SecurityDesc, fsSymbol.SecurityDesc)
                    AddTag(str, FIXUtil.Tags.SecurityType, fsSymbol.SecurityType, True)
                    ' Literal tag 9943 carries QuoteType in this branch in place of the QuoteType
                    ' tag; ParseTag maps 9943 back into QuoteType.
                    AddTag(str, "9943", fsSymbol.QuoteType, True)
                Next
            Case 7
                AddTag(str, FIXUtil.Tags.QuoteReqID, QuoteReqID)
                AddTag(str, FIXUtil.Tags.NoRelatedSym, Symbols.Count)
                For Each fsSymbol In Symbols
                    AddTag(str, FIXUtil.Tags.SecurityIDSource, fsSymbol.SecurityIDSource)
                    AddTag(str, FIXUtil.Tags.SecurityID, fsSymbol.SecurityID)
                    AddTag(str, FIXUtil.Tags.OrderQty, fsSymbol.OrderQty)
                Next

            Case 10
                AddTag(str, FIXUtil.Tags.MarketSegmentID, MarketSegmentID)
                ' Only this branch guards against an empty list: with no symbols the output ends
                ' after MarketSegmentID and omits the NoRelatedSym count.
                If Symbols.Count > 0 Then
                    AddTag(str, FIXUtil.Tags.NoRelatedSym, Symbols.Count)
                    For Each fsSymbol In Symbols
                        AddTag(str, FIXUtil.Tags.SecurityID, fsSymbol.SecurityID)
                        AddTag(str, FIXUtil.Tags.SecurityIDSource, fsSymbol.SecurityIDSource)
                        AddTag(str, FIXUtil.Tags.OrderQty, fsSymbol.OrderQty, True)
                        AddTag(str, FIXUtil.Tags.TransactTime, fsSymbol.TransactTime)
                    Next
                End If
            Case 2
                AddTag(str, FIXUtil.Tags.QuoteReqID, QuoteReqID)
                ' Literal tag 9139 is the one ParseTag reads back into OrignatorUserID.
                AddTag(str, "9139", OrignatorUserID)
                AddTag(str, FIXUtil.Tags.NoRelatedSym, Symbols.Count)
                For Each fsSymbol In Symbols
                    AddTag(str, FIXUtil.Tags.Symbol, fsSymbol.Symbol)
                    AddTag(str, FIXUtil.Tags.SecurityType, fsSymbol.SecurityType, True)
                    AddTag(str, FIXUtil.Tags.QuoteType, fsSymbol.QuoteType)
                    AddTag(str, FIXUtil.Tags.OrderQty, fsSymbol.OrderQty)
                    AddTag(str, FIXUtil.Tags.Side, fsSymbol.Side, True)
                Next


        End Select

        Return Encoding.ASCII.GetBytes(str.ToString())
    End Function

    ''' <summary>
    ''' Consumes one tag/value pair and returns True when the tag belongs to this message, False
    ''' otherwise, so the caller learns whether the tag was handled.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        Select Case piTag
            Case 131 : QuoteReqID = psValue
            Case 1028 : ManualOrderIndicator = psValue
            ' The declared group count is accepted but not stored; Symbols ends up with as many
            ' entries as tags 55 (or 48 under EurexEMDI) opened.
            Case 146
            ' Tag 55 starts a new group entry; the per-symbol tags below write into whichever
            ' entry was added last, so they require one to exist already.
            Case 55 : Symbols.Add(New FIXSymbol) : Symbols.Item(Symbols.Count - 1).Symbol = psValue
            Case 38 : Symbols.Item(Symbols.Count - 1).OrderQty = psValue
            Case 54 : Symbols.Item(Symbols.Count - 1).Side = psValue
            Case 60 : Symbols.Item(Symbols.Count - 1).TransactTime = psValue
            Case 107 : Symbols.Item(Symbols.Count - 1).SecurityDesc = psValue
            Case 167 : Symbols.Item(Symbols.Count - 1).SecurityType = psValue
            Case 48
                ' Under EurexEMDI, SecurityID opens a new entry as Symbol does; in every other
                ' version it fills in the current entry.
                Select Case MessageVersion


                    Case FIXUtil.FixMessageVersion.EurexEMDI
                        Symbols.Add(New FIXSymbol)
                        Symbols.Item(Symbols.Count - 1).SecurityID = psValue
                    Case Else
                        Symbols.Item(Symbols.Count - 1).SecurityID = psValue

                End Select

            Case 22 : Symbols.Item(Symbols.Count - 1).SecurityIDSource = psValue
            Case 537 : Symbols.Item(Symbols.Count - 1).QuoteType = psValue

            Case 9943 : Symbols.Item(Symbols.Count - 1).QuoteType = psValue


            Case 1300 : MarketSegmentID = psValue
            Case 25015 : RegulatoryText = psValue
            Case 9139 : OrignatorUserID = psValue
            Case Else
                Return False
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Writes every request field as an attribute regardless of MessageVersion, then each FIXSymbol
    ''' appends its own XML under the same root element, whose markup is returned.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim objDom As XmlDocument

        objDom = New XmlDocument
        Dim objRoot As XmlNode = objDom.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        objDom.AppendChild(objRoot)

        SaveBaseAttributes(objRoot)

        XMLUtil.SaveAttribute(objRoot, "QuoteReqID", QuoteReqID)
        XMLUtil.SaveAttribute(objRoot, "MarketSegmentID", MarketSegmentID)
        XMLUtil.SaveAttribute(objRoot, "RegulatoryText", RegulatoryText)

        XMLUtil.SaveAttribute(objRoot, "ManualOrderIndicator", ManualOrderIndicator)
        XMLUtil.SaveAttribute(objRoot, "OrignatorUserID", OrignatorUserID)

        Dim fsSymbol As FIXSymbol
        For Each fsSymbol In Symbols
            fsSymbol.AddMessageXML(objRoot)
        Next

        Return objRoot.OuterXml
    End Function


End Class
