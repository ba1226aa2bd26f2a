' Sends the same order performance data as MsgOrderPerformance in a more compact layout: short
' strings, a byte for the application, a short for the count, and for each order a 32-bit duration
' and a byte for the response. It holds a MsgOrderPerformance as its payload. When building bytes
' it reads that payload through For Each, and when parsing it builds a new one through AddImp.
Option Strict On
Option Explicit On 

Imports T4.Definitions
Imports System.IO
Imports System.Text

<Obsolete("This class not needed when 2.0.77 is minimum version.")> _
Public Class MsgOrderPerformance2
	Inherits Message

#Region " Message format version "

	Private Const mciMessageVersion As Int16 = 1
	'V2 changes ----------------
	'V3 changes ----------------

#End Region

#Region " Declarations "

	''' <summary>
	''' Must be set, either by the one-argument constructor or by parsing, before bytes or XML are
	''' built, because InitMessageData leaves it Nothing.
	''' </summary>
	Public Performance As MsgOrderPerformance

#End Region

#Region " Constructors "

	Public Sub New()

		MyBase.New(MessageType.OrderPerformance2, MessageCategory.Order, mciMessageVersion)

	End Sub

	Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)

		MyBase.New(MessageType.OrderPerformance2, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)

	End Sub

	Public Sub New(ByVal poPerformance As MsgOrderPerformance)

		MyBase.New(MessageType.OrderPerformance2, MessageCategory.Order, mciMessageVersion)

		Performance = poPerformance

	End Sub

#End Region

#Region " Overrides "

	Protected Overrides Sub InitMessageData()

	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim loMemoryStream As MemoryStream
		Dim loWriter As BinaryWriter
           Dim loOrder As MsgOrderPerformance.Order

		loMemoryStream = New MemoryStream()
		loWriter = New BinaryWriter(loMemoryStream, Encoding.UTF8)

		Message.WriteShortString(loWriter, Performance.AccountID)
		Message.WriteShortString(loWriter, Performance.MarketID)
		Message.WriteInt(loWriter, Convert.ToInt32(Performance.App), Message.IntSize.Byte)
		' The count is written at IntSize.Short, so the number of orders has to fit that width to
		' round-trip.
		Message.WriteInt(loWriter, Performance.Count, Message.IntSize.Short)

		For Each loOrder In Performance

			Message.WriteShortString(loWriter, loOrder.UniqueID)
			loWriter.Write(loOrder.Duration)
			Message.WriteInt(loWriter, Convert.ToInt32(loOrder.Response), Message.IntSize.Byte)

		Next

		Return loMemoryStream.ToArray()

	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

		Dim loMemoryStream As MemoryStream
		Dim loReader As BinaryReader
		Dim liIndex As Integer
		Dim liCount As Integer
           Dim lsUniqueID As String
           Dim liDuration As Integer
           Dim loResponse As ResponsePending

		loMemoryStream = New MemoryStream(pbData)
		loReader = New BinaryReader(loMemoryStream, Encoding.UTF8)

		Performance = New MsgOrderPerformance()
		' As in MsgOrderPerformance, the account ID is upper-cased on read.
		Performance.AccountID = UCase(Message.ReadShortString(loReader))
		Performance.MarketID = Message.ReadShortString(loReader)
           Performance.App = CType(Message.ReadInt(loReader, Message.IntSize.Byte), Definitions.Application)
           liCount = Message.ReadInt(loReader, Message.IntSize.Short)

           For liIndex = 0 To liCount - 1

               lsUniqueID = Message.ReadShortString(loReader)

               liDuration = loReader.ReadInt32()

               loResponse = CType(Message.ReadInt(loReader, Message.IntSize.Byte), ResponsePending)

               ' AddImp skips SyncCtl because this MsgOrderPerformance was created just above and
               ' no other caller holds it yet.
               Performance.AddImp(lsUniqueID, liDuration, loResponse)

           Next

       End Sub

	Protected Overrides Function BuildMessageXML() As String

		' The XML is the wrapped MsgOrderPerformance's own XML, not a separate layout.
		Return Performance.ToXML

	End Function

#End Region

End Class
