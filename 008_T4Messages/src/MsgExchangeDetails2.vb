''' <summary>
''' Describes one exchange by its ID, description, disabled flag, contract type and a UDS flag, and
''' records in Changed whether any of these was altered through its property. Serialization always
''' writes the version 4 layout. Parsing reads the same fields in the same order and stops early for
''' older versions, filling both permission flags with True below version 3. Changed is never
''' serialized, so a receiver sees only the values, not whether they changed.
''' </summary>
Public Class MsgExchangeDetails2
    Inherits Message

    'Persistent Message Data:
    Private Const mciMessageVersion As Short = 4
    ''' <summary>
    ''' Set to True by each property setter when the new value differs; nothing in this class ever
    ''' sets it back to False.
    ''' </summary>
    Public Changed As Boolean 'Not persisted - not necessary for final messages
    Private msExchangeID As String
    Private msDescription As String
    Private mbDisabled As Boolean
    Private menContractType As ContractType
    ''' <summary>
    ''' Writing this public field directly bypasses the UDS property and so does not mark Changed.
    ''' </summary>
    Public mbUDS As Boolean

    Public Property ExchangeID() As String
        Get
            Return msExchangeID
        End Get
        Set(ByVal value As String)
            ' In VB, Nothing compares equal to "", so assigning "" to an unset ID does not count
            ' as a change.
            If msExchangeID <> value Then
                msExchangeID = value
                Changed = True
            End If
        End Set
    End Property

    Public Property Description() As String
        Get
            Return msDescription
        End Get
        Set(ByVal value As String)
            If msDescription <> value Then
                msDescription = value
                Changed = True
            End If
        End Set
    End Property

    Public Property Disabled() As Boolean
        Get
            Return mbDisabled
        End Get
        Set(ByVal value As Boolean)
            If mbDisabled <> value Then
                mbDisabled = value
                Changed = True
            End If
        End Set
    End Property

    Public Property ContractType() As ContractType
        Get
            Return menContractType
        End Get
        Set(ByVal value As ContractType)
            If menContractType <> value Then
                menContractType = value
                Changed = True
            End If
        End Set
    End Property

    <Obsolete("This property not needed when 4.1.0 is minimum version.")>
    Public HasPermission As Boolean 'not needed after 4.1.0 lets remove this duplicate information

    <Obsolete("This property not needed when 4.1.0 is minimum version.")>
    Public HasChartPermission As Boolean 'not needed after 4.1.0 lets remove this duplicate information

    Public Property UDS() As Boolean
        Get
            Return mbUDS
        End Get
        Set(ByVal value As Boolean)
            If mbUDS <> value Then
                mbUDS = value
                Changed = True
            End If
        End Set
    End Property

#Region " Construction "

    Public Sub New()
        ' The literal 4 equals mciMessageVersion; new messages are built at the latest layout.
        MyBase.new(MessageType.ExchangeDetails2, MessageCategory.Depth, 4)  'Gets message version
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ExchangeDetails2, MessageCategory.Depth, piMessageVersion, 4, pbData)
    End Sub

    Public Sub New(ByVal poCopyFrom As MsgExchangeDetails2)
        ' Makes the copy by re-parsing the source's bytes at the source's version rather than by
        ' copying fields, so Changed and any unserialized state are not carried over.
        MyBase.New(MessageType.ExchangeDetails2, MessageCategory.Depth, poCopyFrom.MessageVersion, 4, poCopyFrom.Bytes)
    End Sub

#End Region

    ''' <summary>
    ''' Only the strings are reset; the Boolean and enum fields keep their type defaults of False
    ''' and zero.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        msExchangeID = ""
        msDescription = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loDataStream As New IO.MemoryStream
        Dim loDataWriter As New IO.BinaryWriter(loDataStream, System.Text.Encoding.UTF8)

        Message.WriteShortString(loDataWriter, msExchangeID)
        Message.WriteShortString(loDataWriter, msDescription)
        Message.WriteBoolean(loDataWriter, mbDisabled)
        ' Contract type takes one byte, added in version 2, and is followed by the two permission
        ' flags from version 3.
        Message.WriteInt(loDataWriter, CInt(menContractType), Message.IntSize.Byte)
        'kept for compatability of 3rd party builds
        Message.WriteBoolean(loDataWriter, HasPermission)
        'kept for compatability of 3rd party builds
        Message.WriteBoolean(loDataWriter, HasChartPermission)
        ' UDS is the last byte, added in version 4, and is written through its property getter.
        Message.WriteBoolean(loDataWriter, UDS)

        Return loDataStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim loDataStream As New IO.MemoryStream(pbData)
        Dim loDataReader As New IO.BinaryReader(loDataStream, System.Text.Encoding.UTF8)

        msExchangeID = Message.ReadShortString(loDataReader)
        msDescription = Message.ReadShortString(loDataReader)
        mbDisabled = Message.ReadBoolean(loDataReader)

        ' The version gates mirror the write order. Example: a version 2 payload yields ID,
        ' description, disabled and contract type, sets both permissions to True and leaves UDS
        ' unread.
        If MessageVersion > 1 Then
            menContractType = CType(Message.ReadInt(loDataReader, Message.IntSize.Byte), ContractType)
        Else : menContractType = 0
        End If

        If MessageVersion > 2 Then
            'kept for compatability of 3rd party builds
            HasPermission = Message.ReadBoolean(loDataReader)
            'kept for compatability of 3rd party builds
            HasChartPermission = Message.ReadBoolean(loDataReader)
        Else
            HasPermission = True
            HasChartPermission = True
        End If

        If MessageVersion > 3 Then
            ' Assigns through the property, so parsing sets Changed when the parsed UDS differs
            ' from the current value, unlike the other fields, which are parsed straight into
            ' their backing fields.
            UDS = Message.ReadBoolean(loDataReader)
        End If

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDocument As New Xml.XmlDocument
        Dim oMsgNode As Xml.XmlNode

        oMsgNode = oDocument.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oDocument.AppendChild(oMsgNode)

        XMLUtil.SaveAttribute(oMsgNode, NameOf(ExchangeID), ExchangeID)
        XMLUtil.SaveAttribute(oMsgNode, NameOf(Description), Description)
        XMLUtil.SaveAttribute(oMsgNode, NameOf(Disabled), Disabled.ToString)
        XMLUtil.SaveAttribute(oMsgNode, NameOf(ContractType), ContractType.ToString)
        XMLUtil.SaveAttribute(oMsgNode, NameOf(HasPermission), HasPermission.ToString)
        XMLUtil.SaveAttribute(oMsgNode, NameOf(HasChartPermission), HasChartPermission.ToString)
        ' UDS is passed as a Boolean, while the other flags here are passed through ToString.
        XMLUtil.SaveAttribute(oMsgNode, NameOf(UDS), UDS)

        Return oMsgNode.OuterXml

    End Function

End Class
