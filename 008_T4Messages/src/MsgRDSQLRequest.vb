Option Explicit On
Option Strict On

Imports T4.Definitions
Imports System
Imports System.Xml

Public Class MsgRDSQLRequest
	Inherits Message

	Private Const mciMessageVersion As Int16 = 1

	Public RequestID As String
	''' <summary>
	''' Ordered list of RDCommand objects. The byte and XML forms keep this order.
	''' </summary>
	Private moCol As ArrayList
	Public ExecuteType As RDExecuteType
	Public ThreadGroup As String

    ''' <summary>
    ''' One command text with its type and an ordered parameter list. It holds its owning message so
    ''' that parameter adds use that message's SyncCtl lock.
    ''' </summary>
    Public Class RDCommand

        ''' <summary>
        ''' Its fields are ReadOnly and set only in the constructor, so a parameter cannot change
        ''' after it is created.
        ''' </summary>
        Public Class RDParameter
            Public ReadOnly Name As String = ""
            Public ReadOnly DataType As RDDataType = RDDataType.StringType
            Public ReadOnly Length As Int32 = 0
            Public ReadOnly Value As Object

            Friend Sub New(ByVal psName As String, ByVal penDataType As RDDataType, ByVal piLength As Int32, ByVal poValue As Object)
                Name = psName
                DataType = penDataType
                Length = piLength
                Value = poValue
            End Sub
        End Class

        Public Command As String = ""
        ''' <summary>
        ''' Nothing here gives the enum's zero value.
        ''' </summary>
        Public CommandType As RDCommandType = Nothing
        Private moParams As ArrayList

		Private moMessage As Message

        Friend Sub New(ByVal poMessage As Message)
            moParams = New ArrayList()
            moMessage = poMessage
        End Sub

        Friend Sub New(ByVal poMessage As Message, ByVal psCommand As String, ByVal penCommandType As RDCommandType)
            moParams = New ArrayList()
            moMessage = poMessage
            Command = psCommand
            CommandType = penCommandType
        End Sub

        ''' <summary>
        ''' Appends under the owning message's lock. Parameters are never checked for duplicate
        ''' names, and they keep the order in which they were added.
        ''' </summary>
        Public Sub Add(ByVal psName As String, ByVal penDataType As RDDataType, ByVal piLength As Int32, ByVal poValue As Object)
            moMessage.SyncCtl.EnterLock("MsgRDSQLRequest::RDCommand::Add")
            Try
                moParams.Add(New RDParameter(psName, penDataType, piLength, poValue))
            Finally
                moMessage.SyncCtl.ExitLock("MsgRDSQLRequest::RDCommand::Add")
            End Try
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As RDParameter
            Get
                Return DirectCast(moParams(index), RDParameter)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return moParams.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator
            Return moParams.GetEnumerator()
        End Function

        ''' <summary>
        ''' Per command, writes the command text, Int32 type, Int32 parameter count, and then for
        ''' each parameter its name, Int32 type and Int32 length field. The value bytes follow only
        ''' when the value is not Nothing.
        ''' </summary>
        Friend Sub BuildMessageBytes(ByVal poWriter As System.IO.BinaryWriter)
            Dim oParam As RDParameter
            Dim iIndex As Int32

            poWriter.Write(Message.IfNull(Command, ""))
            poWriter.Write(Convert.ToInt32(CommandType))

            poWriter.Write(moParams.Count)
            For iIndex = 0 To moParams.Count - 1
                oParam = Item(iIndex)

                poWriter.Write(Message.IfNull(oParam.Name, ""))
                poWriter.Write(Convert.ToInt32(oParam.DataType))
                ' The reader treats any negative length as a null value. For example, Length 10
                ' with no value is written as -10, and Length 0 with no value is written as -1.
                If oParam.Value Is Nothing Then
                    ' If they don't give us a length or a value for a
                    ' field, we will default to null; -1 means string,
                    ' any other value means numeric type
                    If oParam.Length > 0 Then
                        poWriter.Write(-oParam.Length)
                    Else
                        poWriter.Write(-1)
                    End If
                Else
                    ' A non-null value writes the length as it is, then the value in an encoding
                    ' picked by DataType. A type without a Case here writes no value bytes, and
                    ' the reader's empty Case Else reads none, so the stream stays aligned.
                    poWriter.Write(oParam.Length)
                    Select Case oParam.DataType
						Case RDDataType.BIGINT
                            poWriter.Write(Convert.ToInt64(oParam.Value))

                        Case RDDataType.DateTime
                            ' DateTime travels as its Int64 tick count. The reader rebuilds it
                            ' with New DateTime(ticks).
                            poWriter.Write(Convert.ToInt64(CDate(oParam.Value).Ticks))

                        Case RDDataType.DECIMAL
                            poWriter.Write(CDec(oParam.Value))

                        Case RDDataType.FLOAT
                            ' FLOAT is sent as a 4-byte Single and REAL as an 8-byte Double.
                            ' ParseMessageBytes reads them with ReadSingle and ReadDouble to
                            ' match.
                            poWriter.Write(CSng(oParam.Value))

                        Case RDDataType.INT
                            poWriter.Write(Convert.ToInt32(oParam.Value))

                        Case RDDataType.REAL
                            poWriter.Write(Convert.ToDouble(oParam.Value))

                        Case RDDataType.StringType
                            poWriter.Write(Message.IfNull(CStr(oParam.Value), ""))

                        Case RDDataType.UUID
                            ' The UUID is sent as its string form and parsed back with New
                            ' Guid(string).
                            poWriter.Write(CType(oParam.Value, Guid).ToString())
                    End Select
                End If
            Next
        End Sub

        ''' <summary>
        ''' Reads one command block in the same order BuildMessageBytes wrote it. It leaves the
        ''' reader just past the block, so the caller can parse the next command from the same
        ''' stream.
        ''' </summary>
        Friend Sub ParseMessageBytes(ByVal poReader As System.IO.BinaryReader)
            Dim iIndex As Int32
            Dim iCnt As Int32

            ' The Data Type (from the definition) defines how we
            ' read in the value from the byte array.
            Dim sField As String
            Dim enDataType As RDDataType
            Dim iLength As Int32
            Dim oVal As Object = Nothing

            Command = poReader.ReadString()
            CommandType = CType(poReader.ReadInt32(), RDCommandType)

            iCnt = poReader.ReadInt32()
            For iIndex = 0 To iCnt - 1
                sField = poReader.ReadString()
                enDataType = CType(poReader.ReadInt32(), RDDataType)

                iLength = poReader.ReadInt32()
                ' A negative length marks a null value, and no value bytes follow it.
                If iLength < 0 Then
                    oVal = Nothing
                Else
                    Select Case enDataType
						Case RDDataType.BIGINT
                            oVal = poReader.ReadInt64()
                        Case RDDataType.DateTime
                            Dim lTicks As Long = poReader.ReadInt64()
                            oVal = New DateTime(lTicks)
                        Case RDDataType.DECIMAL
                            oVal = poReader.ReadDecimal()
                        Case RDDataType.FLOAT
                            oVal = poReader.ReadSingle()
                        Case RDDataType.INT
                            oVal = poReader.ReadInt32()
                        Case RDDataType.REAL
                            oVal = poReader.ReadDouble()
                        Case RDDataType.StringType
                            oVal = poReader.ReadString()
                        Case RDDataType.UUID
                            Dim lID As Guid = New Guid(poReader.ReadString())
                            oVal = lID
                        Case Else
                    End Select
                End If
                ' Turns a negative null marker back into a positive length. For example, -10
                ' becomes 10, and -1 becomes 1.
                iLength = Math.Abs(iLength)
                moParams.Add(New RDParameter(sField, enDataType, iLength, oVal))
            Next
        End Sub

        ''' <summary>
        ''' Adds one RDCommand element under poNode with command attributes, plus one RDParameter
        ''' child per parameter. A null value appears as the text "NULL".
        ''' </summary>
        Friend Sub BuildMessageXML(ByVal poNode As XmlNode)
            Dim oChildNode As XmlNode
            Dim oParamNode As XmlNode
            Dim sValue As String
            Dim iIndex As Int32
            Dim oParam As RDParameter

            oChildNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "RDCommand", "")
            poNode.AppendChild(oChildNode)

            XMLUtil.SaveAttribute(oChildNode, "Command", Command)
            XMLUtil.SaveAttribute(oChildNode, "CommandType", CommandType.ToString)
            XMLUtil.SaveAttribute(oChildNode, "Count", moParams.Count.ToString())

            For iIndex = 0 To moParams.Count - 1
                oParam = Item(iIndex)
                If oParam.Value Is Nothing Then
                    sValue = "NULL"
                Else
                    sValue = oParam.Value.ToString()
                End If

                oParamNode = oChildNode.OwnerDocument.CreateNode(XmlNodeType.Element, "RDParameter", "")
                oChildNode.AppendChild(oParamNode)

                XMLUtil.SaveAttribute(oParamNode, "Name", oParam.Name)
                XMLUtil.SaveAttribute(oParamNode, "DataType", oParam.DataType.ToString)
                XMLUtil.SaveAttribute(oParamNode, "Length", oParam.Length.ToString)
                XMLUtil.SaveAttribute(oParamNode, "Value", sValue)
            Next
        End Sub
    End Class

	''' <summary>
	''' Creates an empty request stamped with this class's message version.
	''' </summary>
	Public Sub New()
		MyBase.New(MessageType.RDSQLRequest, MessageCategory.Misc, MsgRDSQLRequest.mciMessageVersion)
	End Sub

	''' <summary>
	''' The base class receives both the incoming version and this class's version along with the
	''' raw bytes.
	''' </summary>
	Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
		' This constructor is for creating a new instance of a message from
		' a wire or the database

		MyBase.New(MessageType.RDSQLRequest, MessageCategory.Misc, piMessageVersion, MsgRDSQLRequest.mciMessageVersion, pbData, True, False)
	End Sub

	''' <summary>
	''' ExecuteType = Nothing gives the enum's zero value.
	''' </summary>
	Protected Overrides Sub InitMessageData()

		RequestID = ""
		moCol = New ArrayList()
		ExecuteType = Nothing
		ThreadGroup = ""
	End Sub


	''' <summary>
	''' Adds an existing command under this message's lock. The command keeps whatever owning
	''' message it was created with, and that message's lock guards its parameter adds.
	''' </summary>
	Public Sub Add(ByVal poCommand As RDCommand)
		SyncCtl.EnterLock("MsgRDSQLRequest::Add")
		Try
			moCol.Add(poCommand)

		Finally
			SyncCtl.ExitLock("MsgRDSQLRequest::Add")
		End Try
	End Sub


    ''' <summary>
    ''' Creates a command tied to this message and appends it under the lock. It returns the command
    ''' so the caller can add parameters to it.
    ''' </summary>
    Public Function Add(ByVal psCommand As String, Optional ByVal penCommandType As RDCommandType = Nothing, Optional ByVal psTag As String = "") As RDCommand
        Dim oCmd As RDCommand

        oCmd = New RDCommand(Me, psCommand, penCommandType)
        SyncCtl.EnterLock("MsgRDSQLRequest::Add")
        Try
            moCol.Add(oCmd)
        Finally
            SyncCtl.ExitLock("MsgRDSQLRequest::Add")
        End Try

        Return oCmd
    End Function


    Default Public ReadOnly Property Item(ByVal index As Integer) As RDCommand
        Get
            Return DirectCast(moCol(index), RDCommand)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return moCol.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator
        Return moCol.GetEnumerator()
    End Function

    ''' <summary>
    ''' Writes the request header and command count, then lets each command write its own block into
    ''' the same writer, in list order.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim oMemStream As New System.IO.MemoryStream
        Dim oWriter As New System.IO.BinaryWriter(oMemStream, System.Text.Encoding.UTF8)
        Dim iCmd As Integer

        oWriter.Write(Message.IfNull(RequestID, ""))
        oWriter.Write(Convert.ToInt32(ExecuteType))
        oWriter.Write(Message.IfNull(ThreadGroup, ""))
        oWriter.Write(moCol.Count)

        For iCmd = 0 To moCol.Count - 1
            Item(iCmd).BuildMessageBytes(oWriter)
        Next

        Return oMemStream.ToArray()

    End Function

    ''' <summary>
    ''' Replaces any existing commands with the ones read from pbData. Each parsed command is
    ''' created with Me, so its later parameter adds lock this message.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim oMemStream As New System.IO.MemoryStream(pbData)
        Dim oReader As New System.IO.BinaryReader(oMemStream, System.Text.Encoding.UTF8)
        Dim cnt As Integer
        Dim i As Integer
        Dim oCmd As RDCommand

        moCol = New ArrayList()

        ' RequestID is upper-cased on read, so a parsed ID can differ in case from the one that
        ' was sent.
        RequestID = UCase(oReader.ReadString())
        ExecuteType = CType(oReader.ReadInt32(), RDExecuteType)
        ThreadGroup = oReader.ReadString()

        cnt = oReader.ReadInt32()
        For i = 0 To cnt - 1
            oCmd = New RDCommand(Me)
            oCmd.ParseMessageBytes(oReader)
            moCol.Add(oCmd)
        Next
    End Sub

    ''' <summary>
    ''' Builds the root element with the request attributes, then has each command append its own
    ''' RDCommand subtree under it.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New XmlDocument
        Dim oRoot As XmlNode
        Dim iCmd As Integer

        ' Get our root node.
        oRoot = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        oDoc.AppendChild(oRoot)

        XMLUtil.SaveAttribute(oRoot, "RequestID", RequestID)
        XMLUtil.SaveAttribute(oRoot, "ExecuteType", ExecuteType.ToString)
        XMLUtil.SaveAttribute(oRoot, "ThreadGroup", ThreadGroup)
        XMLUtil.SaveAttribute(oRoot, "Count", moCol.Count.ToString())

        For iCmd = 0 To moCol.Count - 1
            Item(iCmd).BuildMessageXML(oRoot)
        Next

        Return XMLUtil.FormatXML(oRoot.OuterXml)

    End Function
End Class
