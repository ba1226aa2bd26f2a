''' <summary>
''' Carries one contract month as a message marked Obsolete: exchange ID, contract ID, integer
''' expiry date, contract type and description. The parameterless constructor builds an outgoing
''' message, and the version-and-bytes constructor hands received data to the Message base.
''' BuildMessageBytes and ParseMessageBytes share one field order: exchange ID, contract ID, expiry,
''' contract type as a 32-bit integer, then description. Changing one of them without the other
''' breaks every reader. The property setters raise the public Changed flag only on a real change,
''' while parsing assigns the fields directly and leaves Changed untouched.
''' </summary>
<Obsolete("This class not needed when 2.0.70 is minimum version.")> _
Public Class MsgContractMonthDetails
    Inherits Message

    ''' <summary>
    ''' Format version this class writes; the receiving constructor passes it to the base together
    ''' with the incoming piMessageVersion.
    ''' </summary>
    Const mciMessageVersion As Short = 1
    ''' <summary>
    ''' Each setter raises this when the new value differs from the stored one; no code in this
    ''' class clears it.
    ''' </summary>
    Public Changed As Boolean

    Private msExchangeID As String
    Private msContractID As String
    Private miExpiryDate As Integer
    Private menContractType As ContractType
    Private msDescription As String


    Public Sub New()
        MyBase.New(MessageType.ContractMonthDetails, MessageCategory.Depth, mciMessageVersion)

    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ContractMonthDetails, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Protected Overrides Sub InitMessageData()
        msExchangeID = ""
        msContractID = ""
        msDescription = ""
    End Sub

    Public Property ExchangeID() As String
        Get
            Return msExchangeID
        End Get
        Set(ByVal Value As String)
            ' VB string comparison treats Nothing and "" as equal, so assigning Nothing over an
            ' empty ID neither stores Nothing nor raises Changed.
            If msExchangeID <> Value Then
                msExchangeID = Value
                Changed = True
            End If
        End Set
    End Property

    Public Property ContractID() As String
        Get
            Return msContractID
        End Get
        Set(ByVal Value As String)
            If msContractID <> Value Then
                msContractID = Value
                Changed = True
            End If
        End Set
    End Property

    Public Property ExpiryDate() As Integer
        Get
            Return miExpiryDate
        End Get
        Set(ByVal Value As Integer)
            If miExpiryDate <> Value Then
                miExpiryDate = Value
                Changed = True
            End If
        End Set
    End Property

    Public Property ContractType() As ContractType
        Get
            Return menContractType
        End Get
        Set(ByVal Value As ContractType)
            If menContractType <> Value Then
                menContractType = Value
                Changed = True
            End If
        End Set
    End Property

    Public Property Description() As String
        Get
            Return msDescription
        End Get
        Set(ByVal Value As String)
            If msDescription <> Value Then
                msDescription = Value
                Changed = True
            End If
        End Set
    End Property

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New IO.MemoryStream
        Dim oWriter As New IO.BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)
        ' BinaryWriter.Write(String) writes a 7-bit-encoded byte length and then the UTF-8 bytes,
        ' and it throws on Nothing, hence the empty fallback; "ABC" becomes 03 41 42 43 and an
        ' empty string the single byte 00.
        oWriter.Write(IfNull(msExchangeID, ""))
        oWriter.Write(IfNull(msContractID, ""))
        oWriter.Write(miExpiryDate)
        ' The enum goes out as a full little-endian Int32, so a contract type numbered 2 becomes
        ' 02 00 00 00.
        oWriter.Write(Convert.ToInt32(CInt(menContractType)))
        oWriter.Write(IfNull(msDescription, ""))

        Return oMemoryStream.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemoryStream As New IO.MemoryStream(pbData)
        Dim oReader As New IO.BinaryReader(oMemoryStream, System.Text.Encoding.UTF8)

        msExchangeID = oReader.ReadString
        msContractID = oReader.ReadString
        miExpiryDate = oReader.ReadInt32
        ' CType accepts any Int32, so a number with no named ContractType member is stored
        ' unchanged.
        menContractType = CType(oReader.ReadInt32, ContractType)
        msDescription = oReader.ReadString

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLdoc As New System.Xml.XmlDocument
        Dim oMainNode As System.Xml.XmlNode
        oMainNode = oXMLdoc.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString, "")
        oXMLdoc.AppendChild(oMainNode)

        XMLUtil.SaveAttribute(oMainNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(oMainNode, "ContractID", ContractID)
        XMLUtil.SaveAttribute(oMainNode, "ExpiryDate", ExpiryDate.ToString)
        ' Enum ToString gives the member name, or the plain number for a value with no named
        ' member.
        XMLUtil.SaveAttribute(oMainNode, "ContractType", Me.ContractType.ToString)
        XMLUtil.SaveAttribute(oMainNode, "Description", Description)

        Return XMLUtil.FormatXML(oMainNode.OuterXml)

    End Function

End Class
