' Defines two account messages about executing groups. MsgAccountExecutingGroup carries one
' group's ID, exchange prefix, firm, description and enabled/deleted flags.
' MsgAccountExecutingGroupList carries a group ID with an ordered list of strings added through
' Add. Both write length-prefixed UTF-8 strings with BinaryWriter and read them back in the same
' order, upper-casing IDs on read. Each renders a single XML element named after its MessageType.
Imports System.Xml
Imports T4

Public Class MsgAccountExecutingGroup
    Inherits Message
    Private Const mciMessageVersion As Int16 = 1

    Public ExecutingGroupID As String
    Public ExchangePrefix As String
    Public FirmID As String
    Public Description As String
    Public Enabled As Boolean
    Public Deleted As Boolean

    Public Sub New()
        MyBase.New(MessageType.AccountExecutingGroup, MessageCategory.Account, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.AccountExecutingGroup, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Protected Overrides Sub InitMessageData()
        ExecutingGroupID = ""
        ExchangePrefix = ""
        FirmID = ""
        Description = ""
        ' Enabled is not reset here and keeps its .NET default of False.
        Deleted = False
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As New System.IO.MemoryStream
        Dim oWriter As New System.IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)

        ' Strings go out in the order ExecutingGroupID, ExchangePrefix, FirmID, Description,
        ' followed by the two flags at one byte each. ParseMessageBytes reads them in exactly this
        ' order.
        oWriter.Write(IfNull(ExecutingGroupID, ""))
        oWriter.Write(IfNull(ExchangePrefix, ""))
        oWriter.Write(IfNull(FirmID, ""))
        oWriter.Write(IfNull(Description, ""))
        oWriter.Write(Enabled)
        oWriter.Write(Deleted)
        Return oStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oStream As New System.IO.MemoryStream(pbData)
        Dim oReader As New System.IO.BinaryReader(oStream, System.Text.Encoding.UTF8)

        ' ExecutingGroupID and FirmID are upper-cased on read, so a group sent as eg1 arrives as
        ' EG1. ExchangePrefix and Description keep their case.
        ExecutingGroupID = UCase(oReader.ReadString)
        ExchangePrefix = oReader.ReadString
        FirmID = UCase(oReader.ReadString)
        Description = oReader.ReadString
        Enabled = oReader.ReadBoolean
        Deleted = oReader.ReadBoolean
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New XmlDocument
        Dim oRoot As XmlNode = oXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        oXMLDoc.AppendChild(oRoot)

        XMLUtil.SaveAttribute(oRoot, "ExecutingGroupID", ExecutingGroupID)
        XMLUtil.SaveAttribute(oRoot, "ExchangePrefix", ExchangePrefix)
        XMLUtil.SaveAttribute(oRoot, "FirmID", FirmID)
        XMLUtil.SaveAttribute(oRoot, "Description", Description)
        XMLUtil.SaveAttribute(oRoot, "Enabled", Enabled.ToString)
        XMLUtil.SaveAttribute(oRoot, "Deleted", Deleted.ToString)

        Return oRoot.OuterXml
    End Function
End Class

Public Class MsgAccountExecutingGroupList
    Inherits Message
    Private Const mciMessageVersion As Int16 = 1

    Public ExecutingGroupID As String
    ''' <summary>
    ''' Backing list of strings. It exists only after InitMessageData or ParseMessageBytes has run,
    ''' and Add, Item, Count and GetEnumerator all depend on it.
    ''' </summary>
    Private moCol As ArrayList

    Public Sub New()
        MyBase.New(MessageType.AccountExecutingGroupList, MessageCategory.Account, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.AccountExecutingGroupList, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Public Sub Add(ByVal psExecutingLoginID As String)
        moCol.Add(psExecutingLoginID)
    End Sub

    ''' <summary>
    ''' Casts the stored Object back to String. An index outside 0 to Count - 1 makes ArrayList
    ''' throw ArgumentOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As String
        Get
            Return CType(moCol.Item(index), String)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return moCol.Count()
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator
        Return moCol.GetEnumerator
    End Function

    Protected Overrides Sub InitMessageData()
        ExecutingGroupID = ""
        moCol = New ArrayList
    End Sub

    ''' <summary>
    ''' The layout is the group ID, then an Int32 entry count, then each entry as a length-prefixed
    ''' string. An empty list is therefore just the ID and a zero count.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As New System.IO.MemoryStream
        Dim oWriter As New System.IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)

        oWriter.Write(IfNull(ExecutingGroupID, ""))
        oWriter.Write(moCol.Count)
        For i As Integer = 0 To moCol.Count - 1
            oWriter.Write(Me.Item(i))
        Next
        Return oStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oStream As New System.IO.MemoryStream(pbData)
        Dim oReader As New System.IO.BinaryReader(oStream, System.Text.Encoding.UTF8)
        Dim i, iCount As Int32

        ' A fresh list replaces any earlier entries, so parsing never appends to old data.
        moCol = New ArrayList
        ExecutingGroupID = UCase(oReader.ReadString)
        ' This count drives the loop. A value of 2 reads exactly two strings, and zero or a
        ' negative value reads none.
        iCount = oReader.ReadInt32
        For i = 0 To iCount - 1
            moCol.Add(oReader.ReadString)
        Next
    End Sub

    ''' <summary>
    ''' The root carries ExecutingGroupID and Count. Each entry becomes one Item child, in list
    ''' order, with its value in an ExecutingLoginID attribute.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New XmlDocument
        Dim oRoot As XmlNode = oXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        Dim oNode As XmlNode
        Dim i As Integer

        oXMLDoc.AppendChild(oRoot)

        XMLUtil.SaveAttribute(oRoot, "ExecutingGroupID", ExecutingGroupID)
        XMLUtil.SaveAttribute(oRoot, "Count", moCol.Count.ToString)
        For i = 0 To moCol.Count - 1
            oNode = oXMLDoc.CreateNode(XmlNodeType.Element, "Item", "")
            oRoot.AppendChild(oNode)
            XMLUtil.SaveAttribute(oNode, "ExecutingLoginID", Me.Item(i))
        Next
        Return oRoot.OuterXml
    End Function
End Class
