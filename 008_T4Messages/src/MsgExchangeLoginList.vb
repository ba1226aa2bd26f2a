''' <summary>
''' Carries the executing login IDs for one exchange driver, plus a success flag. IDs sit in a
''' Hashtable whose key and value are the same string, so Add, Contains, Item and Remove all work by
''' ID and duplicates are refused. BuildMessageBytes writes driver ID, prefix, flag, count and each
''' ID. ParseMessageBytes reads them back in that order into a fresh table. BuildMessageXML renders
''' the prefix, the flag, the count and one Item element per ID.
''' </summary>
Public Class MsgExchangeLoginList
    Inherits Message

    ' ExchangeLoginList
    ' #define EXCHANGE_LOGIN_LIST 2023
    ' WORD 2023; //Message ID: EXCHANGE_LOGIN_LIST
    ' STRING ExchangeDriverID;
    ' STRING ExchangePrefix;
    ' BOOLEAN Success
    ' INT Count;
    ' DO count
    ' STRING ExecutingLoginID;

    Private Const mciMessageVersion As Short = 1

    Public Sub New()
        MyBase.new(MessageType.ExchangeLoginList, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.new(MessageType.ExchangeLoginList, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub


    Public ExchangeDriverID As String
    Public ExchangePrefix As String
    Public Success As Boolean

    Private moHash As Hashtable

    Public Sub Add(ByVal psExecutingLoginID As String)
        ' Key and value are both the ID. Hashtable.Add throws ArgumentException if the ID is
        ' already present.
        moHash.Add(psExecutingLoginID, psExecutingLoginID)
    End Sub

    'Default Property
    Public ReadOnly Property _
        Item(ByVal psExecutingLoginID As String) As String
        Get
            ' An unknown ID returns Nothing, since the Hashtable yields Nothing and CStr passes it
            ' through.
            Return CStr(moHash(psExecutingLoginID))
        End Get
    End Property

    Public Function Contains(ByVal psExecutingLoginID As String) As Boolean
        Return moHash.Contains(psExecutingLoginID)
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Return moHash.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator
        ' Yields the ID strings in hash order, not in the order they were added.
        Return moHash.Values.GetEnumerator
    End Function

    Public Sub Remove(ByVal psExecutingLoginID As String)
        moHash.Remove(psExecutingLoginID)
    End Sub

    Public Sub Clear()
        moHash.Clear()
    End Sub

    Protected Overrides Sub InitMessageData()
        Me.ExchangeDriverID = ""
        Me.ExchangePrefix = ""
        Me.Success = False
        moHash = New Hashtable
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New IO.MemoryStream
        Dim oWrite As New IO.BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)
        oWrite.Write(IfNull(Me.ExchangeDriverID, ""))
        oWrite.Write(IfNull(Me.ExchangePrefix, ""))
        ' The flag takes one byte and is read back with ReadBoolean before the count.
        oWrite.Write(Me.Success)
        oWrite.Write(moHash.Count)

        Dim lsExecutingLoginID As String

        For Each lsExecutingLoginID In moHash.Values
            oWrite.Write(IfNull(lsExecutingLoginID, ""))
        Next
        Return oMemoryStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemory As New IO.MemoryStream(pbData)
        Dim oRead As New IO.BinaryReader(oMemory, System.Text.Encoding.UTF8)
        ' Only the driver ID is upper-cased on read; the prefix and the IDs keep their case.
        Me.ExchangeDriverID = UCase$(oRead.ReadString)
        Me.ExchangePrefix = oRead.ReadString
        Me.Success = oRead.ReadBoolean
        moHash = New Hashtable

        Dim lnCount As Integer = oRead.ReadInt32()
        Dim lsExecutingLoginID As String

        For i As Integer = 0 To lnCount - 1
            lsExecutingLoginID = oRead.ReadString
            ' A duplicate ID in the data throws here and stops the parse.
            moHash.Add(lsExecutingLoginID, lsExecutingLoginID)
        Next
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As New Xml.XmlDocument
        Dim oXmlMessage As Xml.XmlNode = Nothing
        Dim oXmlContract As Xml.XmlNode = Nothing
        Dim lsLoginID As String

        oXmlMessage = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oXmlDoc.AppendChild(oXmlMessage)
        ' ExchangeDriverID is not traced. The element carries the prefix, the flag and the count.
        XMLUtil.SaveAttribute(oXmlMessage, "ExchangePrefix", Me.ExchangePrefix)
        XMLUtil.SaveAttribute(oXmlMessage, "Success", Me.Success.ToString)

        XMLUtil.SaveAttribute(oXmlMessage, "Count", moHash.Count.ToString)
        For Each lsLoginID In moHash.Values
            ' Each ID becomes an Item element with an ExecutingLoginID attribute. Three IDs give
            ' Count="3" and three Item children.
            oXmlContract = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, "Item", "")
            oXmlMessage.AppendChild(oXmlContract)
            XMLUtil.SaveAttribute(oXmlContract, "ExecutingLoginID", lsLoginID)
        Next

        Return oXmlMessage.OuterXml
    End Function
End Class
