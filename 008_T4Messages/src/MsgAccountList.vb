''' <summary>
''' Carries a user ID and a list of account ID strings. BuildMessageBytes writes UserID, then an
''' Int32 count, then each ID. ParseMessageBytes reads the same sequence and uses the count to know
''' how many strings follow. A version 1 payload is not read at all, so the receiver ends up with an
''' empty UserID and no IDs.
''' </summary>
<Obsolete("This class not needed when 4.1.0 is minimum version.", False)> _
Public Class MsgAccountList
    Inherits Message
    '- constants ------------------------------------------------------------------------------------
    Private Const mciMessageVersion As Int16 = 2

    '- properties -----------------------------------------
    Public UserID As String
    ''' <summary>
    ''' InitMessageData and ParseMessageBytes both replace this collection with a new one, so a
    ''' reference taken earlier does not see IDs parsed later.
    ''' </summary>
    Public AccountIDs As Collections.Specialized.StringCollection

    '- construction / destruction -------------------------
    Public Sub New()
        'compose the message
        MyBase.New(MessageType.AccountList, MessageCategory.Account, mciMessageVersion)


    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        'parse the data 
        MyBase.New(MessageType.AccountList, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub

    '- message maintenance --------------------------------
    Protected Overrides Sub InitMessageData()
        UserID = ""
        AccountIDs = New Collections.Specialized.StringCollection
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        '- local data ----------------------------------
        Dim loMS As IO.MemoryStream
        Dim loBW As IO.BinaryWriter
        Dim lsItem As String
        Dim loEnum As Collections.Specialized.StringEnumerator

        loMS = New IO.MemoryStream
        loBW = New IO.BinaryWriter(loMS, System.Text.Encoding.UTF8)

        loBW.Write(IfNull(UserID, ""))
        ' The count precedes the strings; three IDs give the Int32 3 followed by three
        ' length-prefixed strings.
        loBW.Write(AccountIDs.Count)
        loEnum = AccountIDs.GetEnumerator
        Do While loEnum.MoveNext
            lsItem = loEnum.Current
            ' Every entry is written, empty or not, so the count and the number of strings that
            ' follow agree.
            loBW.Write(IfNull(lsItem, ""))
        Loop
        Return loMS.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        '- local data ----------------------------------
        Dim loMS As IO.MemoryStream
        Dim loBR As IO.BinaryReader
        Dim liCount As Int32
        Dim liIndex As Int32

        '- parse the data --------------------------------
        loMS = New IO.MemoryStream(pbData)
        loBR = New IO.BinaryReader(loMS, System.Text.Encoding.UTF8)

        AccountIDs = New Collections.Specialized.StringCollection
        If MessageVersion > 1 Then

            UserID = loBR.ReadString
            liCount = loBR.ReadInt32
            ' A count of 0 or less runs no iterations; a count larger than the strings actually
            ' present makes ReadString throw EndOfStreamException.
            For liIndex = 0 To liCount - 1
                AccountIDs.Add(loBR.ReadString)
            Next
        Else
            ' No bytes are read for version 1, so the message comes out with an empty UserID and
            ' an empty list.
            UserID = ""
            AccountIDs.Clear()
        End If


    End Sub

    Protected Overrides Function BuildMessageXML() As String
        '- local data ----------------------------------
        Dim loXMLDoc As New Xml.XmlDocument
        Dim loRoot As Xml.XmlNode
        Dim loAccount As Xml.XmlNode
        Dim lsAccount As String

        loRoot = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        loXMLDoc.AppendChild(loRoot)

        XMLUtil.SaveAttribute(loRoot, "UserID", UserID)
        ' The Count attribute matches the number of Account child elements appended below.
        XMLUtil.SaveAttribute(loRoot, "Count", AccountIDs.Count.ToString)

        For Each lsAccount In AccountIDs
            loAccount = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, "Account", "")
            loRoot.AppendChild(loAccount)
            XMLUtil.SaveAttribute(loAccount, "AccountID", lsAccount)
        Next

        Return loRoot.OuterXml
    End Function

End Class
