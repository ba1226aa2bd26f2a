''' <summary>
''' Carries a user ID and an ordered list of account pairs, each an AccountID plus an Account string
''' held in the nested Account class. Callers fill the list through Add and read it through Count,
''' the default Item property or GetEnumerator, all backed by one private ArrayList.
''' BuildMessageBytes writes UserID, the pair count and then each pair using WriteShortString.
''' ParseMessageBytes reads them back in that order through ReadShortString and Add, so entries
''' arrive in the order they were added.
''' </summary>
<Obsolete("This class not needed when 4.1.0 is minimum version.", False)> _
Public Class MsgAccountList2
    Inherits Message
    '- constants ------------------------------------------------------------------------------------
    Private Const mciMessageVersion As Int16 = 1

    '- properties -----------------------------------------
    Public UserID As String
    ''' <summary>
    ''' This list is filled only through Add, so every element is an Account, which the For Each
    ''' loops and the Item cast rely on.
    ''' </summary>
    Private moCol As ArrayList

    '- construction / destruction -------------------------
    Public Sub New()
        'compose the message
        MyBase.New(MessageType.AccountList2, MessageCategory.Account, mciMessageVersion)

    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        'parse the data 
        MyBase.New(MessageType.AccountList2, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub

    '- message maintenance --------------------------------
    Protected Overrides Sub InitMessageData()
        UserID = ""
        moCol = New ArrayList

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        '- local data ----------------------------------
        Dim loMS As IO.MemoryStream
        Dim loBW As IO.BinaryWriter
        Dim loAccount As Account

        loMS = New IO.MemoryStream
        loBW = New IO.BinaryWriter(loMS, System.Text.Encoding.UTF8)

        ' Strings here use WriteShortString rather than plain BinaryWriter strings, so this layout
        ' differs from MsgAccountList's even where the fields match; the count stays a plain
        ' Int32.
        WriteShortString(loBW, UserID)
        loBW.Write(moCol.Count)
        For Each loAccount In moCol
            WriteShortString(loBW, loAccount.AccountID)
            WriteShortString(loBW, loAccount.Account)
        Next loAccount
        Return loMS.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        '- local data ----------------------------------
        Dim loMS As IO.MemoryStream
        Dim loBR As IO.BinaryReader
        Dim liCount As Int32
        Dim liIndex As Int32
        Dim lsAccountID As String
        Dim lsAccount As String

        '- parse the data --------------------------------
        loMS = New IO.MemoryStream(pbData)
        loBR = New IO.BinaryReader(loMS, System.Text.Encoding.UTF8)

        ' A fresh list replaces any earlier entries, so a parse never appends to previous content.
        moCol = New ArrayList
        UserID = ReadShortString(loBR)
        liCount = loBR.ReadInt32
        ' Each iteration consumes two strings, AccountID then Account; with a count of 2 the
        ' reader takes four short strings in total.
        For liIndex = 0 To liCount - 1
            lsAccountID = ReadShortString(loBR)
            lsAccount = ReadShortString(loBR)
            Add(lsAccountID, lsAccount)
        Next

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        '- local data ----------------------------------
        Dim loXMLDoc As New Xml.XmlDocument
        Dim loRoot As Xml.XmlNode
        Dim loAccountNode As Xml.XmlNode
        Dim loAccount As Account

        loRoot = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        loXMLDoc.AppendChild(loRoot)

        XMLUtil.SaveAttribute(loRoot, "UserID", UserID)
        XMLUtil.SaveAttribute(loRoot, "Count", moCol.Count.ToString)

        For Each loAccount In moCol
            loAccountNode = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, "Account", "")
            loRoot.AppendChild(loAccountNode)
            XMLUtil.SaveAttribute(loAccountNode, "AccountID", loAccount.AccountID)
            XMLUtil.SaveAttribute(loAccountNode, "Account", loAccount.Account)
        Next loAccount

        Return loRoot.OuterXml
    End Function

    ''' <summary>
    ''' Entries are appended without a duplicate check, so the same AccountID can appear more than
    ''' once.
    ''' </summary>
    Public Overloads Sub Add(ByVal psAccountID As String, ByVal psAccount As String)
        moCol.Add(New Account(psAccountID, psAccount))
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return moCol.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As Account
        Get
            ' The index is zero-based; any index below 0 or at or beyond Count makes ArrayList
            ' throw ArgumentOutOfRangeException.
            Return CType(moCol.Item(index), Account)
        End Get
    End Property

    ''' <summary>
    ''' Yields Account objects in insertion order; calling Add while the walk is in progress
    ''' invalidates the enumerator.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator
        Return moCol.GetEnumerator
    End Function
    ''' <summary>
    ''' Holds one pair exactly as given, with no checks on either string.
    ''' </summary>
    Public Class Account
        Public AccountID As String
        Public Account As String
        Public Sub New(ByVal psAccountID As String, ByVal psAccount As String)
            AccountID = psAccountID
            Account = psAccount
        End Sub

    End Class
End Class
