''' <summary>
''' Holds an account-wide status and money summary and converts it to and from a binary layout and
''' an XML element. Property setters raise the public Changed flag when a stored value moves. The
''' writer always emits the newest layout. The parser reads only the fields present in the sender's
''' MessageVersion and zeroes the rest, so data from an older sender still parses. Parsing assigns
''' backing fields directly and clears Changed itself at the end.
''' </summary>
Public Class MsgAccountUpdate2
	Inherits Message

	''' <summary>
	''' Newest layout. ParseMessageBytes gates the tail fields on versions 2 through 5.
	''' </summary>
	Private Const mciMessageVersion As Short = 5

	''' <summary>
	''' A plain field, so editing it never raises Changed. InitMessageData sets it to an empty
	''' string.
	''' </summary>
	Public AccountID As String

	Private menStatus As AccountStatus
	Private mdblBalance As Double
	Private mdblRPL As Double
	Private mdblOvernightUPL As Double
	Private mdblMargin As Double
	Private mdblMP As Double
	Public mdblPremium As Double
	Private mdblLongMP As Double
	Private mdblShortMP As Double
	Private mdblFeesAndCommissions As Double

	''' <summary>
	''' Cleared by both constructors and again at the end of ParseMessageBytes.
	''' </summary>
	Public Changed As Boolean


	Public Property Status() As AccountStatus
		Get
			Return menStatus
		End Get
		Set(ByVal Value As AccountStatus)
			' Same guard in every setter: an equal value leaves Changed alone. A Double NaN never
			' equals itself, so assigning NaN always raises Changed.
			If menStatus <> Value Then
				menStatus = Value
				Changed = True
			End If
		End Set
	End Property


	Public Property Balance() As Double
		Get
			Return mdblBalance
		End Get
		Set(ByVal Value As Double)
			If mdblBalance <> Value Then
				mdblBalance = Value
				Changed = True
			End If
		End Set
	End Property


	Public Property RPL() As Double
		Get
			Return mdblRPL
		End Get
		Set(ByVal Value As Double)
			If mdblRPL <> Value Then
				mdblRPL = Value
				Changed = True
			End If
		End Set
	End Property


	Public Property OvernightUPL() As Double
		Get
			Return mdblOvernightUPL
		End Get
		Set(ByVal Value As Double)
			If mdblOvernightUPL <> Value Then
				mdblOvernightUPL = Value
				Changed = True
			End If
		End Set
	End Property


	Public Property Margin() As Double
		Get
			Return mdblMargin
		End Get
		Set(ByVal Value As Double)
			If mdblMargin <> Value Then
				mdblMargin = Value
				Changed = True
			End If
		End Set
	End Property


	Public Property MP() As Double
		Get
			Return mdblMP
		End Get
		Set(ByVal Value As Double)
			If mdblMP <> Value Then
				mdblMP = Value
				Changed = True
			End If
		End Set
	End Property


	Public Property LongMP() As Double
		Get
			Return mdblLongMP
		End Get
		Set(ByVal Value As Double)
			If mdblLongMP <> Value Then
				mdblLongMP = Value
				Changed = True
			End If
		End Set
	End Property


	Public Property ShortMP() As Double
		Get
			Return mdblShortMP
		End Get
		Set(ByVal Value As Double)
			If mdblShortMP <> Value Then
				mdblShortMP = Value
				Changed = True
			End If
		End Set
	End Property


	Public Property Premium() As Double
		Get
			Return mdblPremium
		End Get
		Set(ByVal Value As Double)
			If mdblPremium <> Value Then
				mdblPremium = Value
				Changed = True
			End If
		End Set
	End Property


	Public Property FeesAndCommissions() As Double
		Get
			Return mdblFeesAndCommissions
		End Get
		Set(ByVal Value As Double)
			If mdblFeesAndCommissions <> Value Then
				mdblFeesAndCommissions = Value
				Changed = True
			End If
		End Set
	End Property


	Public Sub New()
		MyBase.New(MessageType.AccountUpdate2, MessageCategory.Account, mciMessageVersion)
		Changed = False
	End Sub


	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
		MyBase.New(MessageType.AccountUpdate2, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
		Changed = False
	End Sub


	Protected Overrides Sub InitMessageData()
		AccountID = ""
	End Sub


	''' <summary>
	''' Emits AccountID, a one-byte status and nine Doubles (72 bytes) in the version 5 order,
	''' whatever version the message was read from.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim moMemoryStream As New System.IO.MemoryStream
		Dim moWriter As New System.IO.BinaryWriter(moMemoryStream, System.Text.Encoding.UTF8)

		WriteShortString(moWriter, AccountID)
		WriteInt(moWriter, Convert.ToInt32(menStatus), IntSize.Byte)
		moWriter.Write(mdblBalance)
		moWriter.Write(mdblRPL)
		moWriter.Write(mdblOvernightUPL)
		moWriter.Write(mdblMargin)
		moWriter.Write(mdblMP)
		moWriter.Write(mdblPremium)
		' FeesAndCommissions must come before LongMP and ShortMP, because the parser reads it from
		' version 4 and the pair only from version 5.
		moWriter.Write(mdblFeesAndCommissions)
		moWriter.Write(mdblLongMP)
		moWriter.Write(mdblShortMP)

		Return moMemoryStream.ToArray
	End Function


	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim moMemoryStream As New System.IO.MemoryStream(pbData)
		Dim moReader As New System.IO.BinaryReader(moMemoryStream, System.Text.Encoding.UTF8)

		AccountID = ReadShortString(moReader)
		menStatus = ReadInt(moReader, IntSize.Byte)

		mdblBalance = moReader.ReadDouble
		mdblRPL = moReader.ReadDouble
		mdblOvernightUPL = moReader.ReadDouble
		mdblMargin = moReader.ReadDouble
		' A version 3 sender supplies six Doubles after the status byte, Balance through Premium.
		' Those 48 bytes are read, and FeesAndCommissions, LongMP and ShortMP are set to 0.
		If MessageVersion > 1 Then
			mdblMP = moReader.ReadDouble
		Else
			mdblMP = 0
		End If
		If MessageVersion > 2 Then
			mdblPremium = moReader.ReadDouble
		Else
			mdblPremium = 0
		End If
		If MessageVersion > 3 Then
			mdblFeesAndCommissions = moReader.ReadDouble
		Else
			mdblFeesAndCommissions = 0
		End If
		If MessageVersion > 4 Then
			mdblLongMP = moReader.ReadDouble
			mdblShortMP = moReader.ReadDouble
		Else
			mdblLongMP = 0
			mdblShortMP = 0
		End If

		' The parsed message reports no changes, whatever Changed held before.
		Changed = False
	End Sub


	Protected Overrides Function BuildMessageXML() As String
		Dim moDoc As New Xml.XmlDocument
		Dim moMainNode As System.Xml.XmlNode

		moMainNode = moDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
		moDoc.AppendChild(moMainNode)

		XMLUtil.SaveAttribute(moMainNode, "AccountID", AccountID)
		' Status is written by enum name, and numbers use the current culture's format.
		XMLUtil.SaveAttribute(moMainNode, "Status", menStatus.ToString)
		XMLUtil.SaveAttribute(moMainNode, "Balance", mdblBalance.ToString)
		XMLUtil.SaveAttribute(moMainNode, "RPL", mdblRPL.ToString)
		XMLUtil.SaveAttribute(moMainNode, "OvernightUPL", mdblOvernightUPL.ToString)
		XMLUtil.SaveAttribute(moMainNode, "Margin", mdblMargin.ToString)
		XMLUtil.SaveAttribute(moMainNode, "MP", mdblMP.ToString)
		XMLUtil.SaveAttribute(moMainNode, "LongMP", mdblLongMP.ToString)
		XMLUtil.SaveAttribute(moMainNode, "ShortMP", mdblShortMP.ToString)
		XMLUtil.SaveAttribute(moMainNode, "Premium", mdblPremium.ToString)
		XMLUtil.SaveAttribute(moMainNode, "FeesAndCommissions", mdblFeesAndCommissions.ToString)

		Return moMainNode.OuterXml
	End Function

End Class
