Imports T4.Definitions
Imports System
Imports System.Xml

Public Class MsgPerformanceUpdate
	Inherits Message

	''' <summary>
	''' Message version this class writes. The parameterless constructor passes it to the base
	''' class, and the wire constructor passes it next to the received version.
	''' </summary>
	Private Const mciMessageVersion As Int16 = 1

	Public ServerID As String
	Public Server As String
	Public Time As DateTime

	Public ConnectionState As ConnectionSvrState
	Public LoginState As LoginState
	Public LoginReason As String

	''' <summary>
	''' One counter sample. It is stored in moHash under its name and instance joined by an
	''' underscore.
	''' </summary>
	Public Class Counter
		Public Name As String
		Public Instance As String
		Public Value As Long

		Friend Sub New(ByVal psName As String, ByVal psInstance As String, ByVal plValue As Long)
			Name = psName
			Instance = psInstance
			Value = plValue
		End Sub
	End Class

	''' <summary>
	''' Maps the key "{name}_{instance}" to a Counter. For example, name "CPU" with instance "0"
	''' gives the key "CPU_0". Two different pairs that join to the same text, such as "a_b"+"c" and
	''' "a"+"b_c", share one key.
	''' </summary>
	Private moHash As Hashtable

	Public Sub New()

		MyBase.New(MessageType.PerformanceUpdate, MessageCategory.Misc, MsgPerformanceUpdate.mciMessageVersion)
	End Sub

	Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())

		' This constructor is for creating a new instance of a message from
		' a wire or the database

		MyBase.New(MessageType.PerformanceUpdate, MessageCategory.Misc, piMessageVersion, MsgPerformanceUpdate.mciMessageVersion, pbData, True, False)
	End Sub

	Protected Overrides Sub InitMessageData()

		ServerID = ""
		Server = ""
		LoginReason = ""
		moHash = New Hashtable()
	End Sub

	''' <summary>
	''' Runs under the message's SyncCtl lock. If a counter with the same key already exists, the
	''' call changes nothing, so the first value added is the one kept.
	''' </summary>
	Public Sub Add(ByVal psName As String, ByVal psInstance As String, ByVal plValue As Long)

		SyncCtl.EnterLock("MsgPerformanceUpdate::Add")
		Try
			If Not moHash.Contains(String.Format("{0}_{1}", psName, psInstance)) Then
				moHash.Add(String.Format("{0}_{1}", psName, psInstance), New MsgPerformanceUpdate.Counter(psName, psInstance, plValue))
			End If
		Finally
			SyncCtl.ExitLock("MsgPerformanceUpdate::Add")
		End Try
	End Sub

	''' <summary>
	''' Looks the counter up by the same joined key that Add uses. A Hashtable returns Nothing for a
	''' key it does not hold.
	''' </summary>
	Default Public ReadOnly Property Item(ByVal psName As String, ByVal psInstance As String) As Counter
		Get
			Return moHash.Item(String.Format("{0}_{1}", psName, psInstance))
		End Get
	End Property

	''' <summary>
	''' Enumerates the Counter objects in Hashtable order, which is not the order they were added.
	''' </summary>
	Public Function GetEnumerator() As IEnumerator
		Return moHash.Values.GetEnumerator()
	End Function

	''' <summary>
	''' Writes the header fields, then the counter count, then the name, instance and Int64 value of
	''' each counter. BinaryWriter length-prefixes each string in UTF-8, so a reader must use this
	''' exact order.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim oMemStream As New System.IO.MemoryStream
		Dim oWriter As New System.IO.BinaryWriter(oMemStream, System.Text.Encoding.UTF8)
		Dim oCounter As Counter

		oWriter.Write(Message.IfNull(ServerID, ""))
		oWriter.Write(Message.IfNull(Server, ""))
		' Only the tick count is written, so the DateTime Kind is not kept.
		oWriter.Write(Time.Ticks)
		oWriter.Write(Convert.ToInt32(ConnectionState))
		oWriter.Write(Convert.ToInt32(LoginState))
		oWriter.Write(Message.IfNull(LoginReason, ""))

		' The count comes before the entries so a reader knows how many name, instance and value
		' triples follow.
		oWriter.Write(moHash.Count)

		For Each oCounter In moHash.Values
			oWriter.Write(Message.IfNull(oCounter.Name, ""))
			oWriter.Write(Message.IfNull(oCounter.Instance, ""))
			oWriter.Write(oCounter.Value)
		Next

		Return oMemStream.ToArray()
	End Function

	''' <summary>
	''' Builds a root element named after the message type with the header as attributes, then adds
	''' one Counter child element per entry.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String

		Dim oDoc As New XmlDocument
		Dim oRoot As XmlNode
		Dim oNode As XmlNode
		Dim oCounter As Counter

		' Get our root node.
		oRoot = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
		oDoc.AppendChild(oRoot)

		XMLUtil.SaveAttribute(oRoot, "ServerID", ServerID)
		XMLUtil.SaveAttribute(oRoot, "Server", Server)
		XMLUtil.SaveAttribute(oRoot, "Time", Time.ToString)
		XMLUtil.SaveAttribute(oRoot, "ConnectionState", ConnectionState.ToString)
		XMLUtil.SaveAttribute(oRoot, "LoginState", LoginState.ToString)
		XMLUtil.SaveAttribute(oRoot, "LoginReason", LoginReason)

		XMLUtil.SaveAttribute(oRoot, "Count", moHash.Count.ToString)

		For Each oCounter In moHash.Values
			oNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, "Counter", "")
			oRoot.AppendChild(oNode)

			XMLUtil.SaveAttribute(oNode, "Name", oCounter.Name)
			XMLUtil.SaveAttribute(oNode, "Instance", oCounter.Instance)
			XMLUtil.SaveAttribute(oNode, "Value", oCounter.Value.ToString)
		Next

		Return XMLUtil.FormatXML(oRoot.OuterXml)

	End Function
End Class
