'''<summary>
'''This class is used to report order status to GTS clients 
'''</summary>
Public Class MsgOrderUpdateStatus
    Inherits MsgOrderUpdateBase
    ''' <summary>
    ''' Version that newly built messages are stamped with. BuildMessageBytes always writes every
    ''' field up to ATSRegulatoryID, while ParseMessageBytes reads only the fields that the incoming
    ''' MessageVersion has.
    ''' </summary>
    Const mciMessageVersion As Short = 10

#Region "Member vars"
    Public ExchangeOrderID As String
    Public CurrentVolume As Integer
    ''' <summary>
    ''' Current* values describe the order as it stands. The New* fields below are copied from these
    ''' when a parsed message is older than version 3.
    ''' </summary>
    Public CurrentLimitTicks As Integer
    Public CurrentStopTicks As Integer
    Public PriceType As T4.PriceType
    Public TimeType As T4.TimeType
    Public WorkingVolume As Integer
    Public ExecutingLoginID As String
    Public ActivationType As ActivationType
    Public ActivationValue As String
    Public TrailTicks As Integer
    Public CurrentMaxShow As Integer
    Public UserID As String
    Public UserName As String
    Public UserAddress As String
    Public SessionID As String
    Public AppID As String
    Public AppName As String
    ''' <summary>
    ''' When a version 1 message is parsed, these two copy UserID and UserName, so they are never
    ''' left blank merely because the sender was old.
    ''' </summary>
    Public RoutingUserID As String
    Public RoutingUserName As String
    Public NewVolume As Integer
    Public NewLimitTicks As Integer
    Public NewStopTicks As Integer
    Public NewMaxShow As Integer
    Public Tag As String
    Public TagClOrdId As String
    Public TagOrigClOrdId As String
    Public SMPID As String
    Public ExchangeLoginID As String
    Public ExchangeLocation As String
    Public ATSRegulatoryID As String
    ''' <summary>
    ''' Set to -1 by ParseMessageBytes when the message predates version 8 and so carries no
    ''' sequence value.
    ''' </summary>
    Public SequenceOrder As Integer
#End Region

#Region "Constructors"
    '''<summary>
    ''' Initializes new instnace of the class
    '''</summary>
    Sub New()
        ' Outgoing message: type OrderUpdateStatus, stamped with version 10.
        MyBase.New(MessageType.OrderUpdateStatus, mciMessageVersion)
    End Sub
    '''<summary>
    ''' Initializes new instnace of the class and populates fields
    '''</summary>
    '''<param name="piMessageVersion">Message version from incoming message </param>
    '''<param name="pbData">encoded incoming binary message data </param>
    Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        ' Incoming message: the sender's version is passed together with this class's version 10
        ' and the raw bytes to be decoded.
        MyBase.New(MessageType.OrderUpdateStatus, piMessageVersion, mciMessageVersion, pbData)
    End Sub
#End Region

#Region "Protected Methods"
    '''<summary>
    ''' Resets all fields 
    '''</summary>
    Protected Overrides Sub InitMessageData()
        ' Base fields are reset first. Only the string fields are cleared here, so the numeric and
        ' enum fields keep whatever values they already hold.
        MyBase.BaseInitMessageData()
        ExchangeOrderID = ""
        ExecutingLoginID = ""
        ActivationValue = ""
        UserID = ""
        UserName = ""
        UserAddress = ""
        SessionID = ""
        AppID = ""
        AppName = ""
        RoutingUserID = ""
        RoutingUserName = ""
        Tag = ""
        TagClOrdId = ""
        TagOrigClOrdId = ""
        SMPID = ""
        ExchangeLoginID = ""
        ExchangeLocation = ""
        ATSRegulatoryID = ""
    End Sub

    '''<summary>
    ''' Encodes message data into BinaryWriter
    '''</summary>
    '''<returns> Byte array containing encoded message data</returns>
    Protected Overrides Function BuildMessageBytes() As Byte()
        ' Create memory stream and binary writer
        Dim oms As New System.IO.MemoryStream
        ' BinaryWriter.Write(String) emits a length prefix followed by UTF-8 bytes, which matches
        ' the UTF-8 BinaryReader.ReadString calls in ParseMessageBytes.
        Dim obw As New System.IO.BinaryWriter(oms, System.Text.Encoding.UTF8)

        ' Write the data to the stream
        MyBase.BaseBuildMessageBytes(obw)
        ' From ExchangeOrderID through RoutingUserName, strings use the writer's own
        ' length-prefixed format, and from Tag onward they use WriteShortString. The reader
        ' mirrors this split with ReadString and ReadShortString, so a field's format cannot
        ' change without breaking older peers.
        obw.Write(Message.IfNull(ExchangeOrderID))
        obw.Write(CurrentVolume)
        obw.Write(CurrentLimitTicks)
        obw.Write(CurrentStopTicks)
        ' Enums travel as 4-byte Int32 values, which ParseMessageBytes casts back to PriceType and
        ' TimeType.
        obw.Write(CType(PriceType, Integer))
        obw.Write(CType(TimeType, Integer))
        obw.Write(WorkingVolume)
        obw.Write(Message.IfNull(ExecutingLoginID))
        obw.Write(Message.IfNull(UserID))
        obw.Write(Message.IfNull(UserName))
        obw.Write(Message.IfNull(UserAddress))
        obw.Write(Message.IfNull(SessionID))
        obw.Write(Message.IfNull(AppID))
        obw.Write(Message.IfNull(AppName))
        obw.Write(CType(ActivationType, Integer))
        obw.Write(Message.IfNull(ActivationValue))
        obw.Write(TrailTicks)
        obw.Write(CurrentMaxShow)
        obw.Write(Message.IfNull(RoutingUserID))
        obw.Write(Message.IfNull(RoutingUserName))
        ' The New* block is appended after the fields that version 2 already had, which is why a
        ' parser of a version 2 or older message stops before it.
        obw.Write(NewVolume)
        obw.Write(NewLimitTicks)
        obw.Write(NewStopTicks)
        obw.Write(NewMaxShow)
        ' Each field from here on was added in a later version. Its position must stay in step
        ' with the MessageVersion > n gate in ParseMessageBytes that reads it.
        Message.WriteShortString(obw, Tag)
        Message.WriteShortString(obw, TagClOrdId)
        Message.WriteShortString(obw, TagOrigClOrdId)
        Message.WriteShortString(obw, SMPID)
        ' In this layout SequenceOrder follows SMPID, whereas MsgOrderUpdateStatus2 writes
        ' SequenceOrder before SMPID. The two byte layouts cannot be read with each other's
        ' parser.
        obw.Write(SequenceOrder)
        Message.WriteShortString(obw, ExchangeLoginID)
        Message.WriteShortString(obw, ExchangeLocation)
        Message.WriteShortString(obw, ATSRegulatoryID)

        ' ToArray returns only the bytes actually written, not the stream's spare buffer capacity.
        Return oms.ToArray
    End Function

    '''<summary>
    ''' Parses message bytes into fields
    '''</summary>
    '''<param name="pbData">encoded incoming binary message data </param>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' Create memory stream and binary reader
        Dim oms As New System.IO.MemoryStream(pbData)
        Dim obr As New System.IO.BinaryReader(oms, System.Text.Encoding.UTF8)

        ' The base fields come first, mirroring BaseBuildMessageBytes at the start of the writer.
        MyBase.BaseParseMessageBytes(obr)
        ExchangeOrderID = obr.ReadString
        CurrentVolume = obr.ReadInt32
        CurrentLimitTicks = obr.ReadInt32
        CurrentStopTicks = obr.ReadInt32
        PriceType = CType(obr.ReadInt32, PriceType)
        TimeType = CType(obr.ReadInt32, TimeType)
        WorkingVolume = obr.ReadInt32
        ExecutingLoginID = obr.ReadString

        ' UserID, SessionID and AppID are upper-cased on read but not on write, so a round trip
        ' can change their case. UserName and AppName keep their case.
        UserID = UCase(obr.ReadString)
        UserName = obr.ReadString
        UserAddress = obr.ReadString
        SessionID = UCase(obr.ReadString)
        AppID = UCase(obr.ReadString)
        AppName = obr.ReadString
        ActivationType = CType(obr.ReadInt32, ActivationType)
        ActivationValue = obr.ReadString
        TrailTicks = obr.ReadInt32
        CurrentMaxShow = obr.ReadInt32
        ' Each gate reads a field only if the message's version is high enough, and otherwise
        ' fills in a default. For example, a version 3 message reads RoutingUser* and New* but not
        ' Tag: gate 163 (3 > 1) and gate 170 (3 > 2) read, and gate 181 (3 > 3) fails, so Tag
        ' becomes "".
        If MessageVersion > 1 Then
            RoutingUserID = obr.ReadString
            RoutingUserName = obr.ReadString
        Else
            RoutingUserID = UserID
            RoutingUserName = UserName
        End If
        If MessageVersion > 2 Then
            NewVolume = obr.ReadInt32
            NewLimitTicks = obr.ReadInt32
            NewStopTicks = obr.ReadInt32
            NewMaxShow = obr.ReadInt32
        Else
            ' Without these fields in the message, New* mirror the Current* values, so a reader
            ' comparing the two sees no pending change.
            NewVolume = CurrentVolume
            NewLimitTicks = CurrentLimitTicks
            NewStopTicks = CurrentStopTicks
            NewMaxShow = CurrentMaxShow
        End If
        If MessageVersion > 3 Then
            Tag = Message.ReadShortString(obr)
        Else
            Tag = ""
        End If
        If MessageVersion > 4 Then
            TagClOrdId = Message.ReadShortString(obr)
        Else
            TagClOrdId = ""
        End If
        If MessageVersion > 5 Then
            TagOrigClOrdId = Message.ReadShortString(obr)
        Else
            TagOrigClOrdId = ""
        End If
        If MessageVersion > 6 Then
            SMPID = Message.ReadShortString(obr)
        Else
            SMPID = ""
        End If
        If MessageVersion > 7 Then
            SequenceOrder = obr.ReadInt32
        Else
            ' -1 marks the absence of a sequence value, and it can be told apart from a real
            ' sequence number of 0.
            SequenceOrder = -1
        End If
        If MessageVersion > 8 Then
            ExchangeLoginID = Message.ReadShortString(obr)
            ' Both exchange fields arrived together in version 9 and are read under one gate, so
            ' one of them cannot be present without the other.
            ExchangeLocation = Message.ReadShortString(obr)
        Else
            ExchangeLoginID = ""
            ExchangeLocation = ""
        End If
        ' Version 10 is the current mciMessageVersion, so this is the last field a current writer
        ' emits. A newer field would need its own gate placed after this one.
        If MessageVersion > 9 Then
            ATSRegulatoryID = Message.ReadShortString(obr)
        Else
            ATSRegulatoryID = ""
        End If
    End Sub

    '''<summary>
    ''' Encodes message data into XML structure
    '''</summary>
    '''<returns> XML Node containing encoded message data</returns>
    Protected Overrides Function BuildMessageXML() As String

        Dim oXMLDoc As New System.Xml.XmlDocument
        ' The root element is named after MessageType, and the fields become its attributes, not
        ' child elements.
        Dim oXMLNode As Xml.XmlNode = oXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oXMLDoc.AppendChild(oXMLNode)

        ' The base class adds its attributes first. The attribute order below differs from the
        ' binary order, which does no harm because attributes are looked up by name.
        MyBase.BaseToXML(oXMLNode)
        XMLUtil.SaveAttribute(oXMLNode, "ExchangeOrderID", ExchangeOrderID)
        XMLUtil.SaveAttribute(oXMLNode, "CurrentVolume", CurrentVolume.ToString)
        XMLUtil.SaveAttribute(oXMLNode, "CurrentLimitTicks", CurrentLimitTicks.ToString)
        XMLUtil.SaveAttribute(oXMLNode, "CurrentStopTicks", CurrentStopTicks.ToString)
        XMLUtil.SaveAttribute(oXMLNode, "NewVolume", NewVolume.ToString)
        XMLUtil.SaveAttribute(oXMLNode, "NewLimitTicks", NewLimitTicks.ToString)
        XMLUtil.SaveAttribute(oXMLNode, "NewStopTicks", NewStopTicks.ToString)
        XMLUtil.SaveAttribute(oXMLNode, "PriceType", PriceType.ToString)
        XMLUtil.SaveAttribute(oXMLNode, "TimeType", TimeType.ToString)
        XMLUtil.SaveAttribute(oXMLNode, "WorkingVolume", WorkingVolume.ToString)
        XMLUtil.SaveAttribute(oXMLNode, "ExecutingLoginID", ExecutingLoginID)
        XMLUtil.SaveAttribute(oXMLNode, "UserID", UserID)
        XMLUtil.SaveAttribute(oXMLNode, "UserName", UserName)
        XMLUtil.SaveAttribute(oXMLNode, "UserAddress", UserAddress)
        XMLUtil.SaveAttribute(oXMLNode, "SessionID", SessionID)
        XMLUtil.SaveAttribute(oXMLNode, "AppID", AppID)
        XMLUtil.SaveAttribute(oXMLNode, "AppName", AppName)
        XMLUtil.SaveAttribute(oXMLNode, "ActivationType", ActivationType.ToString)
        XMLUtil.SaveAttribute(oXMLNode, "ActivationValue", ActivationValue)
        XMLUtil.SaveAttribute(oXMLNode, "TrailTicks", TrailTicks.ToString)
        XMLUtil.SaveAttribute(oXMLNode, "CurrentMaxShow", CurrentMaxShow.ToString)
        XMLUtil.SaveAttribute(oXMLNode, "NewMaxShow", NewMaxShow.ToString)
        XMLUtil.SaveAttribute(oXMLNode, "RoutingUserID", RoutingUserID)
        XMLUtil.SaveAttribute(oXMLNode, "RoutingUserName", RoutingUserName)
        XMLUtil.SaveAttribute(oXMLNode, "Tag", Tag)
        XMLUtil.SaveAttribute(oXMLNode, "TagClOrdId", TagClOrdId)
        XMLUtil.SaveAttribute(oXMLNode, "TagOrigClOrdId", TagOrigClOrdId)
        XMLUtil.SaveAttribute(oXMLNode, "SMPID", SMPID)
        XMLUtil.SaveAttribute(oXMLNode, "SequenceOrder", SequenceOrder)
        XMLUtil.SaveAttribute(oXMLNode, "ExchangeLoginID", ExchangeLoginID)
        XMLUtil.SaveAttribute(oXMLNode, "ExchangeLocation", ExchangeLocation)
        XMLUtil.SaveAttribute(oXMLNode, "ATSRegulatoryID", ATSRegulatoryID)
        ' OuterXml returns the single element with all its attributes as text.
        Return oXMLNode.OuterXml
    End Function
#End Region
End Class


'''<summary>
'''This class is used to report order status to GTS clients 
'''</summary>
Public Class MsgOrderUpdateStatus2
    Inherits Message
    ''' <summary>
    ''' Version 6 of the wrapper, numbered separately from the 10 of MsgOrderUpdateStatus. Its gates
    ''' in ParseMessageBytes use their own thresholds.
    ''' </summary>
    Const mciMessageVersion As Short = 6

#Region "Member vars"
    ''' <summary>
    ''' The wrapped update. BuildMessageBytes and BuildMessageXML both read through it, so it must
    ''' be set before either one runs.
    ''' </summary>
    Public Update As MsgOrderUpdateStatus
#End Region

#Region "Constructors"
    '''<summary>
    ''' Initializes new instnace of the class
    '''</summary>
    Sub New()
        MyBase.New(MessageType.OrderUpdateStatus2, MessageCategory.Order, mciMessageVersion)
    End Sub
    '''<summary>
    ''' Initializes new instnace of the class and populates fields
    '''</summary>
    '''<param name="piMessageVersion">Message version from incoming message </param>
    '''<param name="pbData">encoded incoming binary message data </param>
    Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.OrderUpdateStatus2, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' The given update is held by reference, so bytes built later reflect its fields as they stand
    ''' at build time.
    ''' </summary>
    Sub New(ByVal poUpdate As MsgOrderUpdateStatus)
        MyBase.New(MessageType.OrderUpdateStatus2, MessageCategory.Order, mciMessageVersion)
        Update = poUpdate
    End Sub
#End Region

#Region "Protected Methods"
    '''<summary>
    ''' Resets all fields 
    '''</summary>
    Protected Overrides Sub InitMessageData()
    End Sub

    '''<summary>
    ''' Encodes message data into BinaryWriter
    '''</summary>
    '''<returns> Byte array containing encoded message data</returns>
    Protected Overrides Function BuildMessageBytes() As Byte()
        ' Create memory stream and binary writer
        Dim oMemStream As New System.IO.MemoryStream
        Dim oWriter As New System.IO.BinaryWriter(oMemStream, System.Text.Encoding.UTF8)


        ' Write the data to the stream
        MsgOrderUpdateBase.BaseBuildMessageBytes2(oWriter, Update)
        ' Unlike MsgOrderUpdateStatus, every string here, ExchangeOrderID included, uses
        ' WriteShortString, and ParseMessageBytes reads each with ReadShortString.
        Message.WriteShortString(oWriter, Update.ExchangeOrderID)
        oWriter.Write(Update.CurrentVolume)
        oWriter.Write(Update.CurrentLimitTicks)
        oWriter.Write(Update.CurrentStopTicks)
        ' PriceType, TimeType and ActivationType are written with IntSize.Byte and read back with
        ' the same size, and both ends must keep using that size.
        Message.WriteInt(oWriter, CType(Update.PriceType, Integer), Message.IntSize.[Byte])
        Message.WriteInt(oWriter, CType(Update.TimeType, Integer), Message.IntSize.[Byte])
        oWriter.Write(Update.WorkingVolume)
        Message.WriteShortString(oWriter, Update.ExecutingLoginID)

        Message.WriteShortString(oWriter, Update.UserID)
        Message.WriteShortString(oWriter, Update.UserName)
        Message.WriteShortString(oWriter, Update.UserAddress)
        Message.WriteShortString(oWriter, Update.SessionID)
        Message.WriteShortString(oWriter, Update.AppID)
        Message.WriteShortString(oWriter, Update.AppName)
        Message.WriteInt(oWriter, CType(Update.ActivationType, Integer), IntSize.[Byte])
        Message.WriteShortString(oWriter, Update.ActivationValue)
        oWriter.Write(Update.TrailTicks)
        oWriter.Write(Update.CurrentMaxShow)
        Message.WriteShortString(oWriter, Update.RoutingUserID)
        Message.WriteShortString(oWriter, Update.RoutingUserName)
        oWriter.Write(Update.NewVolume)
        oWriter.Write(Update.NewLimitTicks)
        oWriter.Write(Update.NewStopTicks)
        oWriter.Write(Update.NewMaxShow)
        Message.WriteShortString(oWriter, Update.Tag)
        Message.WriteShortString(oWriter, Update.TagClOrdId)
        Message.WriteShortString(oWriter, Update.TagOrigClOrdId)
        oWriter.Write(Update.SequenceOrder)
        Message.WriteShortString(oWriter, Update.SMPID)
        ' ATSRegulatoryID shares version 6 with SMPID, and ParseMessageBytes reads both under one
        ' gate.
        Message.WriteShortString(oWriter, Update.ATSRegulatoryID)
        Return oMemStream.ToArray
    End Function

    '''<summary>
    ''' Parses message bytes into fields
    '''</summary>
    '''<param name="pbData">encoded incoming binary message data </param>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' Create memory stream and binary reader
        Dim oMemStream As New System.IO.MemoryStream(pbData)
        Dim oReader As New System.IO.BinaryReader(oMemStream, System.Text.Encoding.UTF8)
        ' A fresh MsgOrderUpdateStatus receives the parsed values, so any update object held
        ' before parsing is left unchanged.
        Update = New MsgOrderUpdateStatus()
        ' The base fields are read into the new update before its own fields, matching
        ' BaseBuildMessageBytes2 at the start of the writer.
        MsgOrderUpdateBase.BaseParseMessageBytes2(oReader, Update)
        Update.ExchangeOrderID = Message.ReadShortString(oReader)
        Update.CurrentVolume = oReader.ReadInt32
        Update.CurrentLimitTicks = oReader.ReadInt32
        Update.CurrentStopTicks = oReader.ReadInt32
        Update.PriceType = CType(Message.ReadInt(oReader, Message.IntSize.[Byte]), PriceType)
        Update.TimeType = CType(Message.ReadInt(oReader, Message.IntSize.[Byte]), TimeType)
        Update.WorkingVolume = oReader.ReadInt32
        Update.ExecutingLoginID = Message.ReadShortString(oReader)

        ' As in MsgOrderUpdateStatus, UserID, SessionID and AppID are upper-cased on read only.
        Update.UserID = UCase(Message.ReadShortString(oReader))
        Update.UserName = Message.ReadShortString(oReader)
        Update.UserAddress = Message.ReadShortString(oReader)
        Update.SessionID = UCase(Message.ReadShortString(oReader))
        Update.AppID = UCase(Message.ReadShortString(oReader))
        Update.AppName = Message.ReadShortString(oReader)
        Update.ActivationType = CType(Message.ReadInt(oReader, Message.IntSize.[Byte]), ActivationType)
        Update.ActivationValue = Message.ReadShortString(oReader)
        Update.TrailTicks = oReader.ReadInt32
        Update.CurrentMaxShow = oReader.ReadInt32
        ' These fields have no version gate and are read unconditionally, because every version of
        ' this wrapper carries them.
        Update.RoutingUserID = Message.ReadShortString(oReader)
        Update.RoutingUserName = Message.ReadShortString(oReader)
        Update.NewVolume = oReader.ReadInt32
        Update.NewLimitTicks = oReader.ReadInt32
        Update.NewStopTicks = oReader.ReadInt32
        Update.NewMaxShow = oReader.ReadInt32
        'Tag added in MsgOrderUpdateStatus2 version 2
        If MessageVersion > 1 Then
            Update.Tag = Message.ReadShortString(oReader)
        Else
            Update.Tag = ""
        End If
        'TagClOrdId added in MsgOrderUpdateStatus2 version 3
        If MessageVersion > 2 Then
            Update.TagClOrdId = Message.ReadShortString(oReader)
        Else
            Update.TagClOrdId = ""
        End If
        'TagOrigClOrdId added in MsgOrderUpdateStatus2 version 4
        If MessageVersion > 3 Then
            Update.TagOrigClOrdId = Message.ReadShortString(oReader)
        Else
            Update.TagOrigClOrdId = ""
        End If
        'SequenceOrder added in MsgOrderUpdateStatus2 version 5
        If MessageVersion > 4 Then
            Update.SequenceOrder = oReader.ReadInt32
        Else
            ' -1 marks a wrapper older than version 5, which carries no sequence value.
            Update.SequenceOrder = -1
        End If
        'SMPID added in MsgOrderUpdateStatus2 version 6
        If MessageVersion > 5 Then
            ' Both strings are read under the single version 6 gate, in the order the writer emits
            ' them.
            Update.SMPID = Message.ReadShortString(oReader)
            Update.ATSRegulatoryID = Message.ReadShortString(oReader)
        Else
            Update.SMPID = ""
            Update.ATSRegulatoryID = ""
        End If
    End Sub

    '''<summary>
    ''' Encodes message data into XML structure
    '''</summary>
    '''<returns> XML Node containing encoded message data</returns>
    Protected Overrides Function BuildMessageXML() As String
        ' The XML is produced by the wrapped update, so its root element carries that update's
        ' MessageType, not OrderUpdateStatus2.
        Return Update.ToXML()
    End Function
#End Region

End Class
