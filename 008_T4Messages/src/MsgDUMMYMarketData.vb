''' <summary>
''' Describes one market as a DUMMYMarketData Depth message: exchange, contract, integer ExpiryDate,
''' UniqueID, a tick timestamp, and a strategy type with its list of legs. Outgoing messages are
''' built at version 2, and BuildMessageBytes always writes the version-2 layout. ParseMessageBytes
''' reads the strategy and legs only when MessageVersion is above 1, so version-1 payloads still
''' parse. Leg is an immutable pair of leg ID and volume.
''' </summary>
Public Class MsgDUMMYMarketData
	Inherits Message

	Private Const mciMessageVersion As Short = 2

	Public ExchangeID As String
	Public ContractID As String
	Public ExpiryDate As Integer
	Public UniqueID As String
  Public Time As Long
  Public Strategy As StrategyType
  ''' <summary>
  ''' Although this is a public field, InitMessageData and ParseMessageBytes replace it with a new
  ''' list. References taken from Legs before that stop tracking the message's legs.
  ''' </summary>
  Public moLegs As ArrayList

  Public ReadOnly Property Legs() As ArrayList
    Get
      Return moLegs
    End Get
  End Property

  Public Sub New()
    MyBase.New(MessageType.DUMMYMarketData, MessageCategory.Depth, mciMessageVersion)
  End Sub

  Public Sub New(piMessageVersion As Short, pbData() As Byte)
    MyBase.New(MessageType.DUMMYMarketData, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

	Protected Overrides Sub InitMessageData()
		ExchangeID = ""
		ContractID = ""
		UniqueID = ""
    Time = Now.Ticks
    moLegs = New ArrayList
  End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim oStream As New System.IO.MemoryStream
		Dim oWriter As New System.IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)

		oWriter.Write(IfNull(ExchangeID, ""))
		oWriter.Write(IfNull(ContractID, ""))
		oWriter.Write(ExpiryDate)
		oWriter.Write(IfNull(UniqueID, ""))
    oWriter.Write(Time)

    oWriter.Write(CInt(Strategy))
    ' The count is written first, then each leg as a length-prefixed ID and a 4-byte volume. For
    ' example, legs "A" and "BC" add 4 + (2+4) + (3+4) = 17 bytes. Every element must be a Leg, or
    ' the For Each cast fails.
    oWriter.Write(Legs.Count)
    For Each oLeg As Leg In Legs
      ' Leg IDs must not be Nothing, because BinaryWriter.Write(String) rejects a null string.
      oWriter.Write(oLeg.LegUniqueID)
      oWriter.Write(oLeg.LegVolume)
    Next

		Return oStream.ToArray
	End Function

	Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
		Dim oStream As New System.IO.MemoryStream(pbData)
		Dim oReader As New System.IO.BinaryReader(oStream, System.Text.Encoding.UTF8)

    moLegs = New ArrayList
		ExchangeID = oReader.ReadString
		ContractID = oReader.ReadString
		ExpiryDate = oReader.ReadInt32
		' UniqueID is upper-cased on read, so an "ab" that was sent arrives as "AB".
		UniqueID = UCase(oReader.ReadString)
    Time = oReader.ReadInt64

    If MessageVersion > 1 Then
      Strategy = CType(oReader.ReadInt32, StrategyType)
      Dim liLegCount As Integer = oReader.ReadInt32
      For liLeg As Integer = 0 To liLegCount - 1
        Dim lsLegUniqueID As String = oReader.ReadString
        Dim liLegVolume As Integer = oReader.ReadInt32
        Legs.Add(New Leg(lsLegUniqueID, liLegVolume))
      Next liLeg
    Else
      ' A version-1 payload ends after Time, so Strategy falls back to None and Legs stays empty.
      Strategy = StrategyType.None
    End If
  End Sub

	Protected Overrides Function BuildMessageXML() As String
		Dim oDocument As New System.Xml.XmlDocument
		Dim oNode As System.Xml.XmlNode

		'Create the root element
		oNode = oDocument.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString(), "")
		oDocument.AppendChild(oNode)

		XMLUtil.SaveAttribute(oNode, "ExchangeID", ExchangeID)
		XMLUtil.SaveAttribute(oNode, "ContractID", ContractID)
		XMLUtil.SaveAttribute(oNode, "ExpiryDate", ExpiryDate.ToString)
		XMLUtil.SaveAttribute(oNode, "UniqueID", UniqueID)
    XMLUtil.SaveAttribute(oNode, "Time", Time.ToString)
    XMLUtil.SaveAttribute(oNode, "Strategy", Strategy.ToString)
    ' LegCount repeats the number of Leg child elements appended below.
    XMLUtil.SaveAttribute(oNode, "LegCount", Legs.Count.ToString)
    For Each oLeg As Leg In Legs
      Dim loLegNode As System.Xml.XmlNode = oDocument.CreateNode(System.Xml.XmlNodeType.Element, "Leg", "")
      oNode.AppendChild(loLegNode)
      XMLUtil.SaveAttribute(loLegNode, "LegUniqueID", oLeg.LegUniqueID, False)
      XMLUtil.SaveAttribute(loLegNode, "LegVolume", oLeg.LegVolume.ToString, False)
    Next

		Return oNode.OuterXml
	End Function

  Public Class Leg
    Public ReadOnly LegUniqueID As String
    Public ReadOnly LegVolume As Integer

    Public Sub New(psLegUniqueID As String, piLegVolume As Integer)
      LegUniqueID = psLegUniqueID
      LegVolume = piLegVolume
    End Sub
  End Class
End Class
