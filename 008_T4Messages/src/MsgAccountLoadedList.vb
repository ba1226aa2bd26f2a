''' <summary>
''' Carries a set of account IDs together with two flags, Complete and Loaded. Callers build the set
''' with Add, which ignores repeats, and query it with Contains, Count and GetEnumerator. All of
''' these work on a private Hashtable whose key and value are both the ID itself. BuildMessageBytes
''' writes both flags, the count and each ID, and ParseMessageBytes rebuilds the table in that
''' order. Since a Hashtable keeps no fixed order, the IDs are written and listed in no particular
''' sequence.
''' </summary>
Public Class MsgAccountLoadedList
    Inherits Message

    '- constants ------------------------------------------------------------------------------------
    Private Const mciMessageVersion As Int16 = 1

    '- properties -----------------------------------------
    Private moHash As Hashtable
    Public Complete As Boolean                            'true if this is the last in a multi-part message
    ''' <summary>
    ''' Set to True by InitMessageData and carried unchanged through the bytes and the XML; nothing
    ''' in this class reads it otherwise.
    ''' </summary>
    Public Loaded As Boolean


    '- construction / destruction -------------------------
    Public Sub New()
        'compose the message
        MyBase.New(MessageType.AccountLoadedList, MessageCategory.Account, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        'parse the data 
        MyBase.New(MessageType.AccountLoadedList, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub


    '- methods --------------------------------------------
    Public Sub Add(ByVal psAccountID As String)
        ' Adding "A1" twice leaves Count at 1; the comparison is case-sensitive, so "a1" and "A1"
        ' are two entries, and a Nothing ID makes Contains throw ArgumentNullException.
        If Not moHash.Contains(psAccountID) Then
            moHash.Add(psAccountID, psAccountID)
        End If
    End Sub
    Public Function Contains(ByVal psAccountID As String) As Boolean
        Return moHash.Contains(psAccountID)
    End Function
    Public ReadOnly Property Count() As Integer
        Get
            Return moHash.Count
        End Get
    End Property
    Public Function GetEnumerator() As System.Collections.IEnumerator
        ' Yields the stored IDs in Hashtable order, not the order they were added.
        Return moHash.Values.GetEnumerator
    End Function

    '- message maintenance --------------------------------
    Protected Overrides Sub InitMessageData()
        Complete = False
        Loaded = True
        moHash = New Hashtable
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        '- local data ----------------------------------
        Dim loMS As IO.MemoryStream
        Dim loBW As IO.BinaryWriter
        Dim lsItem As String

        loMS = New IO.MemoryStream
        loBW = New IO.BinaryWriter(loMS, System.Text.Encoding.UTF8)

        loBW.Write(Complete)
        loBW.Write(Loaded)
        ' The count is read from the table just before its values are written, so it matches the
        ' number of strings that follow.
        loBW.Write(moHash.Count)
        For Each lsItem In moHash.Values
            loBW.Write(IfNull(lsItem, ""))
        Next
        Return loMS.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        '- local data ----------------------------------
        Dim loMS As IO.MemoryStream
        Dim loBR As IO.BinaryReader
        Dim liCount As Int32
        Dim liIndex As Int32
        Dim lsItem As String

        '- parse the data --------------------------------
        loMS = New IO.MemoryStream(pbData)
        loBR = New IO.BinaryReader(loMS, System.Text.Encoding.UTF8)
        ' A new table replaces the old one, so parsing never merges with earlier contents.
        moHash = New Hashtable
        Complete = loBR.ReadBoolean
        Loaded = loBR.ReadBoolean
        liCount = loBR.ReadInt32
        For liIndex = 0 To liCount - 1
            lsItem = loBR.ReadString
            ' This calls Hashtable.Add directly rather than the class's Add, so a payload that
            ' repeats an ID throws ArgumentException; payloads from BuildMessageBytes contain no
            ' repeats because Add removed them.
            moHash.Add(lsItem, lsItem)
        Next
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        '- local data ----------------------------------
        Dim loXMLDoc As New Xml.XmlDocument
        Dim loRoot As Xml.XmlNode
        Dim loAccount As Xml.XmlNode
        Dim lsAccount As String

        loRoot = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        loXMLDoc.AppendChild(loRoot)

        XMLUtil.SaveAttribute(loRoot, "Complete", Complete.ToString)
        XMLUtil.SaveAttribute(loRoot, "Loaded", Loaded.ToString)
        XMLUtil.SaveAttribute(loRoot, "Count", moHash.Count.ToString)

        For Each lsAccount In moHash.Values
            loAccount = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, "Account", "")
            loRoot.AppendChild(loAccount)
            XMLUtil.SaveAttribute(loAccount, "AccountID", lsAccount)
        Next

        Return loRoot.OuterXml
    End Function

End Class
