' Defines binary-encoded miscellaneous messages, compiled only when T4Message is "40": a password
' change request and its response, connection settings, and a license check. Each class writes its
' fields in a fixed order with a UTF-8 BinaryWriter and reads them back in exactly that order with
' a BinaryReader, so adding, removing or reordering a field breaks decoding of existing payloads.
' mciMessageVersion is the layout each class writes; ParseMessageBytes checks MessageVersion and
' substitutes defaults for fields an older payload lacks. BuildMessageXML renders the fields as
' attributes.
#If T4Message = "40" Then
Public Class MsgChangePassword
    Inherits Message
    ''' <summary>
    ''' The version this class writes; the data constructor passes the sender's version to the base
    ''' alongside it.
    ''' </summary>
    Const mciMessageVersion As Short = 1

    ' BeginGen

    Public UserID As String
    Public Password As String
    Public NewPassword As String

    ' EndGen

    Public Sub New()
        MyBase.New(MessageType.ChangePassword, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ChangePassword, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub

    Protected Overrides Sub InitMessageData()
        ' BeginGen

        UserID = ""
        Password = ""
        NewPassword = ""

        ' EndGen
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New System.IO.MemoryStream
        Dim w As New System.IO.BinaryWriter(ms, System.Text.Encoding.UTF8)

        ' BeginGen

        w.Write(IfNull(UserID, ""))
        w.Write(IfNull(Password, ""))
        w.Write(IfNull(NewPassword, ""))

        ' EndGen

        Return ms.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim ms As New System.IO.MemoryStream(pbData)
        Dim r As New System.IO.BinaryReader(ms, System.Text.Encoding.UTF8)

        ' BeginGen

        UserID = r.ReadString()
        Password = r.ReadString()
        NewPassword = r.ReadString()

        ' EndGen

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim Doc As New System.Xml.XmlDocument
        Dim Root As System.Xml.XmlNode = Doc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        Doc.AppendChild(Root)

        ' BeginGen

        XMLUtil.SaveAttribute(Root, "UserID", UserID)
        ' Both passwords are replaced by a fixed mask, so the XML form never shows them.
        XMLUtil.SaveAttribute(Root, "Password", "***")
        XMLUtil.SaveAttribute(Root, "NewPassword", "***")

        ' EndGen

        Return Root.OuterXml
    End Function

End Class

Public Class MsgChangePasswordResponse
    Inherits Message
    Const mciMessageVersion As Short = 1

    ' BeginGen

    Public UserID As String
    ''' <summary>
    ''' InitMessageData does not reset Result, so it keeps the enum's default until parsed or
    ''' assigned.
    ''' </summary>
    Public Result As LoginResult

    ' EndGen

    Public Sub New()
        MyBase.New(MessageType.ChangePasswordResponse, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ChangePasswordResponse, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub

    Protected Overrides Sub InitMessageData()
        ' BeginGen

        UserID = ""

        ' EndGen
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New System.IO.MemoryStream
        Dim w As New System.IO.BinaryWriter(ms, System.Text.Encoding.UTF8)

        ''BeginGen
        w.Write(IfNull(UserID, ""))
        ' The enum travels as a 4-byte Int32 and is read back with ReadInt32.
        w.Write(CInt(Result))
        ' EndGen

        Return ms.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim ms As New System.IO.MemoryStream(pbData)
        Dim r As New System.IO.BinaryReader(ms, System.Text.Encoding.UTF8)

        ' BeginGen
        UserID = r.ReadString()
        Result = r.ReadInt32()
        ' EndGen
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim Doc As New System.Xml.XmlDocument
        Dim Root As System.Xml.XmlNode = Doc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        Doc.AppendChild(Root)

        ' BeginGen
        XMLUtil.SaveAttribute(Root, "UserID", UserID)
        XMLUtil.SaveAttribute(Root, "Result", Result.ToString)
        ' EndGen

        Return Root.OuterXml
    End Function

End Class

Public Class MsgConnectionSettings
    Inherits Message
    ''' <summary>
    ''' Version 2 added the Application byte; a version 1 payload ends after Compressed.
    ''' </summary>
    Const mciMessageVersion As Short = 2

    ' BeginGen

    Public Bandwidth As BandwidthType
    Public Compressed As Boolean
    Public Application As Application

    ' EndGen

    Public Sub New()
        MyBase.New(MessageType.ConnectionSettings, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ConnectionSettings, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub

    Protected Overrides Sub InitMessageData()
        ' BeginGen

        Bandwidth = 0
        Compressed = False
        Application = 0

        ' EndGen
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New System.IO.MemoryStream
        Dim w As New System.IO.BinaryWriter(ms, System.Text.Encoding.UTF8)

        ' BeginGen

        w.Write(CInt(Bandwidth))
        w.Write(Compressed)
        ' Application takes a single byte here, matching the ReadInt call in ParseMessageBytes.
        WriteInt(w, CInt(Application), IntSize.Byte)

        ' EndGen

        Return ms.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim ms As New System.IO.MemoryStream(pbData)
        Dim r As New System.IO.BinaryReader(ms, System.Text.Encoding.UTF8)

        ' BeginGen

        Bandwidth = r.ReadInt32()
        Compressed = r.ReadBoolean()
        ' A version 1 payload has no Application byte, so it is set to 0 rather than read.
        If MessageVersion > 1 Then
            Application = ReadInt(r, IntSize.Byte)
        Else
            Application = 0
        End If

        ' EndGen

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim Doc As New System.Xml.XmlDocument
        Dim Root As System.Xml.XmlNode = Doc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        Doc.AppendChild(Root)

        ' BeginGen

        XMLUtil.SaveAttribute(Root, "Bandwidth", Bandwidth.ToString)
        XMLUtil.SaveAttribute(Root, "Compressed", Compressed.ToString)
        XMLUtil.SaveAttribute(Root, "Application", Application.ToString)


        ' EndGen

        Return Root.OuterXml
    End Function


End Class

Public Class MsgLicenseCheck
    Inherits Message
    ''' <summary>
    ''' Versions 2 to 5 each appended fields. ParseMessageBytes gates each addition on
    ''' MessageVersion, while BuildMessageBytes always writes the full version 5 layout.
    ''' </summary>
    Const mciMessageVersion As Short = 5

    ' BeginGen

    Public Username As String
    Public UserID As String
    Public UserAddress As String
    Public UserRoles As String
    Public AppName As String
    Public AppID As String
    Public AppMultiInstance As Boolean
    Public SessionID As String
    Public UserHandler As String
    Public DriverMode As DriverMode
    Public MACAddress As String
    Public ServerType As APIServerType
    Public LinkedUserID As String

    ' EndGen

    Public Sub New()
        MyBase.New(MessageType.LicenseCheck, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.LicenseCheck, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub

    Protected Overrides Sub InitMessageData()
        ' BeginGen

        Username = ""
        UserID = ""
        UserAddress = ""
        UserRoles = ""
        AppName = ""
        AppID = ""
        AppMultiInstance = False
        SessionID = ""
        UserHandler = ""
        ' DriverMode starts at 2, the same value given to version 1 payloads that lack the field;
        ' ServerType is not reset here.
        DriverMode = 2
        MACAddress = ""
        LinkedUserID = ""

        ' EndGen
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New System.IO.MemoryStream
        Dim w As New System.IO.BinaryWriter(ms, System.Text.Encoding.UTF8)

        ' BeginGen

        w.Write(IfNull(Username, ""))
        w.Write(IfNull(UserID, ""))
        w.Write(IfNull(UserAddress, ""))
        w.Write(IfNull(UserRoles, ""))
        w.Write(IfNull(AppName, ""))
        w.Write(IfNull(AppID, ""))
        ' The Boolean travels as an Int32, True as 1 and False as 0; on read, any nonzero value
        ' converts back to True.
        w.Write(Convert.ToInt32(AppMultiInstance))
        w.Write(IfNull(SessionID, ""))
        w.Write(IfNull(UserHandler, ""))
        w.Write(CInt(DriverMode))
        ' Writes an Int32 of 0 to keep the version 3 layout; the reader reads this value and
        ' discards it.
        w.Write(CInt(False))
        ' MACAddress and LinkedUserID use the short-string helpers rather than BinaryWriter
        ' strings, so they must be read with ReadShortString.
        WriteShortString(w, MACAddress)
        WriteInt(w, CInt(ServerType), IntSize.Byte)
        WriteShortString(w, LinkedUserID)

        ' EndGen

        Return ms.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim ms As New System.IO.MemoryStream(pbData)
        Dim r As New System.IO.BinaryReader(ms, System.Text.Encoding.UTF8)

        ' BeginGen

        Username = r.ReadString()
        UserID = r.ReadString()
        UserAddress = r.ReadString()
        UserRoles = r.ReadString()
        AppName = r.ReadString()
        AppID = r.ReadString()
        AppMultiInstance = r.ReadInt32()
        SessionID = r.ReadString()
        UserHandler = r.ReadString()
        ' For example, a version 3 payload reads DriverMode and the discarded Int32. It then sets
        ' MACAddress to empty, ServerType to 0 and LinkedUserID to empty, because the later blocks
        ' are skipped.
        If MessageVersion > 1 Then
            DriverMode = r.ReadInt32()
        Else
            DriverMode = 2
        End If
        ' The value still has to be read so that the fields after it line up.
        If MessageVersion > 2 Then
            ' No longer used
            r.ReadInt32()
        End If
        If MessageVersion > 3 Then
            MACAddress = ReadShortString(r)
        Else
            MACAddress = ""
        End If
        If MessageVersion > 4 Then
            ServerType = ReadInt(r, IntSize.Byte)
            LinkedUserID = ReadShortString(r)
        Else
            ServerType = 0
            LinkedUserID = ""
        End If

        ' EndGen

    End Sub

    ''' <summary>
    ''' Enums and Booleans are rendered with ToString, so they show by name or as True/False rather
    ''' than as numbers.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim Doc As New System.Xml.XmlDocument
        Dim Root As System.Xml.XmlNode = Doc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        Doc.AppendChild(Root)

        ' BeginGen

        XMLUtil.SaveAttribute(Root, "Username", Username)
        XMLUtil.SaveAttribute(Root, "UserID", UserID)
        XMLUtil.SaveAttribute(Root, "UserAddress", UserAddress)
        XMLUtil.SaveAttribute(Root, "UserRoles", UserRoles)
        XMLUtil.SaveAttribute(Root, "AppName", AppName)
        XMLUtil.SaveAttribute(Root, "AppID", AppID)
        XMLUtil.SaveAttribute(Root, "AppMultiInstance", AppMultiInstance.ToString)
        XMLUtil.SaveAttribute(Root, "SessionID", SessionID)
        XMLUtil.SaveAttribute(Root, "UserHandler", UserHandler)
        XMLUtil.SaveAttribute(Root, "DriverMode", DriverMode.ToString)
        XMLUtil.SaveAttribute(Root, "MACAddress", MACAddress)
        XMLUtil.SaveAttribute(Root, "ServerType", ServerType.ToString)
        XMLUtil.SaveAttribute(Root, "LinkedUserID", LinkedUserID)

        ' EndGen

        Return Root.OuterXml
    End Function


End Class
#End If
