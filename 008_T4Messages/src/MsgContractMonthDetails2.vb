''' <summary>
''' Wraps a MsgContractMonthDetails under its own message type with a different binary layout,
''' marked Obsolete. Building reads the wrapped object's properties, parsing creates a new one, and
''' XML is delegated to it, so Details must be set before bytes or XML are built.
''' </summary>
<Obsolete("This class not needed when 2.0.70 is minimum version.")> _
Public Class MsgContractMonthDetails2
    Inherits Message

    Const mciMessageVersion As Short = 1
    ''' <summary>
    ''' Holds the caller's object by reference, so later changes to it show up here; the
    ''' parameterless constructor and InitMessageData leave it Nothing.
    ''' </summary>
    Public Details As MsgContractMonthDetails

    Public Sub New()
        MyBase.New(MessageType.ContractMonthDetails2, MessageCategory.Depth, mciMessageVersion)

    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ContractMonthDetails2, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Public Sub New(ByVal poDetails As MsgContractMonthDetails)
        MyBase.New(MessageType.ContractMonthDetails2, MessageCategory.Depth, mciMessageVersion)
        Details = poDetails
    End Sub

    Protected Overrides Sub InitMessageData()

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New IO.MemoryStream
        Dim oWriter As New IO.BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)

        WriteShortString(oWriter, Details.ExchangeID)
        WriteShortString(oWriter, Details.ContractID)
        oWriter.Write(Details.ExpiryDate)
        ' The contract type goes through WriteInt at IntSize.Byte instead of the full Int32 the
        ' older class writes; ParseMessageBytes must read it at the same size.
        WriteInt(oWriter, Convert.ToInt32(CInt(Details.ContractType)), IntSize.Byte)
        WriteShortString(oWriter, Details.Description)

        Return oMemoryStream.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemoryStream As New IO.MemoryStream(pbData)
        Dim oReader As New IO.BinaryReader(oMemoryStream, System.Text.Encoding.UTF8)
        Details = New MsgContractMonthDetails
        ' Setting through properties on a new object raises its Changed flag for every value that
        ' differs from the defaults.
        Details.ExchangeID = ReadShortString(oReader)
        Details.ContractID = ReadShortString(oReader)
        Details.ExpiryDate = oReader.ReadInt32
        Details.ContractType = CType(ReadInt(oReader, IntSize.Byte), ContractType)
        Details.Description = ReadShortString(oReader)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Return Details.ToXML
    End Function

End Class
