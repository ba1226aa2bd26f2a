' Carries a firm's profile and risk settings at message version 9: names, parent firm, branding,
' administrator, password rules, limits, margin flags, balance and alert settings.
' BuildMessageBytes always writes every field in version 9 order. ParseMessageBytes walks the same
' order, reading each later group only when Me.MessageVersion exceeds the version before it, and
' otherwise fills fixed defaults. InitMessageData sets defaults for a new object, and several of
' them repeat the defaults in ParseMessageBytes, so a changed default must be edited in both
' places.
Imports System.Xml
Imports System.IO

''' <summary>A firm details</summary>
Public Class MsgFirmDetails
    Inherits Message

    ''' <summary>
    ''' Raising this to add a field also needs a new version branch at the end of ParseMessageBytes
    ''' and the new field written at the end of BuildMessageBytes.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 9

    Public FirmID As String
    Public Firm As String
    Public Description As String
    Public Enabled As Boolean

    Public ParentFirmID As String

    Public [Alias] As String
    Public BrandName As String
    Public Statements As Boolean
    Public Salesman As String

    Public AdministratorUserID As String

    Public PwdComplexity As Boolean
    Public PwdExpireDays As Integer
    Public PwdHistoryDays As Integer

    ' Message version 5
    Public HasLiveSim As Boolean

    ' Message version 6
    Public MaxClipSize As Integer
    Public MaxPosition As Integer

    Public PwdLockout As Integer

    ' Message version 8
    Public EditMargin As Boolean
    Public PreTradeDisabled As Boolean
    Public Balance As Double

    ' Message version 9
    Public AlertEmail As String
    Public AlertRepeatDelay As Integer

    Public Sub New()
        MyBase.New(MessageType.FirmDetails, MessageCategory.Account, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FirmDetails, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Leaves HasLiveSim, MaxClipSize, MaxPosition, EditMargin, PreTradeDisabled and Balance at
    ''' their type defaults of False or 0. ParseMessageBytes, by contrast, uses True for EditMargin
    ''' and PreTradeDisabled when it reads a message older than version 8.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ' Initialize default values
        Me.FirmID = ""
        Me.Firm = ""
        Me.Description = ""
        Me.ParentFirmID = ""

        Me.Alias = ""
        Me.BrandName = ""
        Me.Statements = False
        Me.Salesman = ""

        Me.AdministratorUserID = ""

        Me.PwdComplexity = False
        ' ParseMessageBytes uses the same 100000 default for messages older than version 4.
        Me.PwdExpireDays = 100000
        Me.PwdHistoryDays = 0

        Me.PwdLockout = 5       ' Default at 5 bad attempts

        Me.AlertEmail = ""
        Me.AlertRepeatDelay = 5
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMemoryStream As MemoryStream
        Dim loBinaryWriter As BinaryWriter

        loMemoryStream = New MemoryStream
        loBinaryWriter = New BinaryWriter(loMemoryStream, System.Text.UTF8Encoding.UTF8)

        ' Use of WriteShortString limits this to 15 characters
        loBinaryWriter.Write(Message.IfNull(Me.FirmID, ""))
        loBinaryWriter.Write(Message.IfNull(Me.Firm, ""))
        loBinaryWriter.Write(Message.IfNull(Me.Description, ""))
        ' Booleans here are written two ways, BinaryWriter.Write for the early fields and
        ' Message.WriteBoolean from HasLiveSim on, and each must be read back with the matching
        ' reader in ParseMessageBytes.
        loBinaryWriter.Write(Me.Enabled)

        loBinaryWriter.Write(Message.IfNull(Me.ParentFirmID, ""))

        loBinaryWriter.Write(Message.IfNull(Me.Alias, ""))
        loBinaryWriter.Write(Message.IfNull(Me.BrandName, ""))
        loBinaryWriter.Write(Me.Statements)
        loBinaryWriter.Write(Message.IfNull(Me.Salesman, ""))

        loBinaryWriter.Write(Message.IfNull(Me.AdministratorUserID, ""))

        loBinaryWriter.Write(Me.PwdComplexity)
        loBinaryWriter.Write(Me.PwdExpireDays)
        loBinaryWriter.Write(Me.PwdHistoryDays)

        Message.WriteBoolean(loBinaryWriter, Me.HasLiveSim)

        loBinaryWriter.Write(Me.MaxClipSize)
        loBinaryWriter.Write(Me.MaxPosition)

        loBinaryWriter.Write(Me.PwdLockout)

        Message.WriteBoolean(loBinaryWriter, Me.EditMargin)
        Message.WriteBoolean(loBinaryWriter, Me.PreTradeDisabled)

        loBinaryWriter.Write(Me.Balance)
        ' AlertEmail goes through WriteShortString, unlike the other strings in this method, and
        ' ParseMessageBytes reads it with ReadShortString.
        Message.WriteShortString(loBinaryWriter, Me.AlertEmail)
        loBinaryWriter.Write(Me.AlertRepeatDelay)

        Return loMemoryStream.ToArray()

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loMemoryStream As MemoryStream
        Dim loBinaryReader As BinaryReader

        loMemoryStream = New MemoryStream(pbData)
        loBinaryReader = New BinaryReader(loMemoryStream, System.Text.UTF8Encoding.UTF8)

        ' FirmID and ParentFirmID are uppercased on read, so values written in lowercase come back
        ' in capitals; the other strings keep their case.
        Me.FirmID = UCase(loBinaryReader.ReadString())
        Me.Firm = loBinaryReader.ReadString()
        Me.Description = loBinaryReader.ReadString()
        Me.Enabled = loBinaryReader.ReadBoolean()

        Me.ParentFirmID = UCase(loBinaryReader.ReadString())

        ' Each check skips a group that the sender's version did not include. For a version 6
        ' message, every group up to MaxClipSize and MaxPosition is read. Then PwdLockout becomes
        ' 5, EditMargin and PreTradeDisabled become True, Balance becomes 0, AlertEmail becomes
        ' empty and AlertRepeatDelay becomes 5.
        If Me.MessageVersion > 1 Then
            Me.Alias = loBinaryReader.ReadString()
            Me.BrandName = loBinaryReader.ReadString()
            Me.Statements = loBinaryReader.ReadBoolean()
            Me.Salesman = loBinaryReader.ReadString()
        Else
            Me.Alias = ""
            Me.BrandName = ""
            Me.Statements = False
            Me.Salesman = ""
        End If

        If Me.MessageVersion > 2 Then
            Me.AdministratorUserID = loBinaryReader.ReadString()
        Else
            Me.AdministratorUserID = ""
        End If

        If Me.MessageVersion > 3 Then
            Me.PwdComplexity = loBinaryReader.ReadBoolean()
            Me.PwdExpireDays = loBinaryReader.ReadInt32()
            Me.PwdHistoryDays = loBinaryReader.ReadInt32()
        Else
            Me.PwdComplexity = False
            Me.PwdExpireDays = 100000
            Me.PwdHistoryDays = 0
        End If

        If Me.MessageVersion > 4 Then
            Me.HasLiveSim = Message.ReadBoolean(loBinaryReader)
        Else
            Me.HasLiveSim = False
        End If

        If Me.MessageVersion > 5 Then
            Me.MaxClipSize = loBinaryReader.ReadInt32
            Me.MaxPosition = loBinaryReader.ReadInt32
        Else
            Me.MaxClipSize = 0
            Me.MaxPosition = 0
        End If

        ' PwdLockout is read only from version 7 on, even though its field is declared among the
        ' version 6 fields.
        If Me.MessageVersion > 6 Then
            Me.PwdLockout = loBinaryReader.ReadInt32
        Else
            Me.PwdLockout = 5
        End If

        ' Version 8 adds the two margin flags and the balance; messages from older senders are
        ' read as if both flags were True.
        If Me.MessageVersion > 7 Then
            Me.EditMargin = Message.ReadBoolean(loBinaryReader)
            Me.PreTradeDisabled = Message.ReadBoolean(loBinaryReader)
            Me.Balance = loBinaryReader.ReadDouble
        Else
            Me.EditMargin = True
            Me.PreTradeDisabled = True
            Me.Balance = 0.0
        End If

        If Me.MessageVersion > 8 Then
            Me.AlertEmail = Message.ReadShortString(loBinaryReader)
            Me.AlertRepeatDelay = loBinaryReader.ReadInt32
        Else
            Me.AlertEmail = ""
            Me.AlertRepeatDelay = 5
        End If

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loXMLDoc As System.Xml.XmlDocument
        Dim loXMLNode As System.Xml.XmlNode

        loXMLDoc = New XmlDocument
        loXMLNode = loXMLDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        loXMLDoc.AppendChild(loXMLNode)

        XMLUtil.SaveAttribute(loXMLNode, "FirmID", Me.FirmID)
        XMLUtil.SaveAttribute(loXMLNode, "Firm", Me.Firm)
        XMLUtil.SaveAttribute(loXMLNode, "Description", Me.Description)
        XMLUtil.SaveAttribute(loXMLNode, "Enabled", Me.Enabled.ToString)
        XMLUtil.SaveAttribute(loXMLNode, "ParentFirmID", Me.ParentFirmID)
        XMLUtil.SaveAttribute(loXMLNode, "Alias", Me.Alias)
        XMLUtil.SaveAttribute(loXMLNode, "BrandName", Me.BrandName)
        XMLUtil.SaveAttribute(loXMLNode, "Statements", Me.Statements.ToString)
        XMLUtil.SaveAttribute(loXMLNode, "Salesman", Me.Salesman)
        XMLUtil.SaveAttribute(loXMLNode, "AdministratorUserID", Me.AdministratorUserID)
        XMLUtil.SaveAttribute(loXMLNode, "PwdComplexity", Me.PwdComplexity.ToString)
        XMLUtil.SaveAttribute(loXMLNode, "PwdExpireDays", Me.PwdExpireDays.ToString)
        XMLUtil.SaveAttribute(loXMLNode, "PwdHistoryDays", Me.PwdHistoryDays.ToString)
        XMLUtil.SaveAttribute(loXMLNode, "HasLiveSim", Me.HasLiveSim.ToString)
        XMLUtil.SaveAttribute(loXMLNode, "MaxClipSize", Me.MaxClipSize.ToString)
        XMLUtil.SaveAttribute(loXMLNode, "MaxPosition", Me.MaxPosition.ToString)
        XMLUtil.SaveAttribute(loXMLNode, "PwdLockout", Me.PwdLockout.ToString)
        XMLUtil.SaveAttribute(loXMLNode, "EditMargin", Me.EditMargin.ToString)
        XMLUtil.SaveAttribute(loXMLNode, "PreTradeDisabled", Me.PreTradeDisabled.ToString)
        ' Balance and the integers are formatted with the current culture here, unlike
        ' MsgFirmBalance, which uses the invariant culture for its balance.
        XMLUtil.SaveAttribute(loXMLNode, "Balance", Me.Balance.ToString)
        XMLUtil.SaveAttribute(loXMLNode, "AlertEmail", Me.AlertEmail)
        XMLUtil.SaveAttribute(loXMLNode, "AlertRepeatDelay", Me.AlertRepeatDelay.ToString)

        Return loXMLNode.OuterXml

    End Function

End Class
