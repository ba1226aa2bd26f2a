' Bundles any number of messages into one message whose payload lists each member's type, version
' and bytes in turn, so a batch travels and is rebuilt as a single unit. Members live in moCol,
' which the init or parse path creates; Add and AddRange append to it and pull the bundle's
' timestamp back to the earliest member's. BuildMessageBytes and ParseMessageBytes wrap the Base*
' routines, and the protected constructors plus those routines let derived message types reuse the
' same list layout under their own type and category.
Imports T4.Messages
Imports System
Imports System.IO
Imports System.Xml
Imports System.Collections


Public Class MessageArray
    Inherits Message

    Private Const mciMessageVersion As Int16 = 1

    ''' <summary>
    ''' Holds Message instances in insertion order; it is created only by BaseInitMessageData or
    ''' BaseParseMessageBytes, and every member method assumes one of them has run.
    ''' </summary>
    Private moCol As ArrayList

    Public Sub New()
        MyBase.New(MessageType.MessageArray, MessageCategory.None, mciMessageVersion)
    End Sub
    Public Sub New(ByVal poCol As ICollection)
        MyBase.New(MessageType.MessageArray, MessageCategory.None, mciMessageVersion)
        Me.AddRange(poCol)
    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.MessageArray, MessageCategory.None, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Protected constructors let derived types use the array layout with their own MessageType and
    ''' MessageCategory.
    ''' </summary>
    Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory)
        MyBase.new(penType, penCategory, mciMessageVersion)
    End Sub
    Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory, ByVal piMessageVersion As Int16)
        MyBase.new(penType, penCategory, piMessageVersion)
    End Sub

    Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory, ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.new(penType, penCategory, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    Public Sub Add(ByVal poMessage As Message)
        ' Nothing is skipped here, unlike AddRange, which adds every element as given; Add also
        ' leaves MessageCategory unchanged.
        If Not poMessage Is Nothing Then
            moCol.Add(poMessage)
            ' use the earliest timestamp
            If poMessage.moTagTimestamp.StartTime < moTagTimestamp.StartTime Then
                moTagTimestamp = poMessage.moTagTimestamp
            End If
        End If
    End Sub
    Public Sub AddRange(ByVal poCol As ICollection)
        ' Each element is cast to Message, so a collection holding any other type throws
        ' InvalidCastException partway through, with the earlier elements already added.
        For Each oMessage As Message In poCol
            moCol.Add(oMessage)
            ' use the earliest timestamp
            If oMessage.moTagTimestamp.StartTime < moTagTimestamp.StartTime Then
                moTagTimestamp = oMessage.moTagTimestamp
            End If

            ' Merges categories as bit flags: with the bundle at 2 and a member at 5, 2 And 5
            ' gives 0, which is not 5, so the bundle becomes 2 Or 5 = 7.
            If (Me.MessageCategory And oMessage.MessageCategory) <> oMessage.MessageCategory Then
                Me.MessageCategory = Me.MessageCategory Or oMessage.MessageCategory
            End If
        Next
    End Sub

    Public ReadOnly Property Count() As Int32
        Get
            Return moCol.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As Message
        Get
            Return moCol.Item(index)
        End Get
    End Property

    ''' <summary>
    ''' Hands out the list's own enumerator, so adding or removing members while enumerating makes
    ''' the enumerator throw, as ArrayList does.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator
        Return moCol.GetEnumerator
    End Function

    ''' <summary>
    ''' Removes by position; later members shift down one index.
    ''' </summary>
    Public Sub Remove(ByVal index As Integer)
        moCol.RemoveAt(index)
    End Sub

    Public Sub Clear()
        ' Clears the members only; the timestamp and MessageCategory gathered by Add and AddRange
        ' stay as they were.
        moCol.Clear()
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub
    ''' <summary>
    ''' Kept separate so derived types can create the list from their own InitMessageData.
    ''' </summary>
    Protected Sub BaseInitMessageData()
        moCol = New ArrayList
    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMem As New IO.MemoryStream
        Dim oWriter As New IO.BinaryWriter(oMem, System.Text.Encoding.UTF8)

        BaseBuildMessageBytes(oWriter)

        Return oMem.ToArray
    End Function

    Protected Sub BaseBuildMessageBytes(ByVal poWriter As BinaryWriter)

        Dim oMsg As Message = Nothing
        Dim i As Integer
        Try
            ' Layout is an Int16 count, then per member an Int16 type, the version, an Int32
            ' length and the member's bytes, matching the reads in BaseParseMessageBytes; CType to
            ' Int16 raises OverflowException past 32767 members, which the catch traces and
            ' rethrows.
            poWriter.Write(CType(moCol.Count, Int16))
            For i = 0 To moCol.Count - 1
                oMsg = CType(moCol.Item(i), Message)
                poWriter.Write(CType(oMsg.MessageType, Int16))
                poWriter.Write(oMsg.MessageVersion)
                poWriter.Write(oMsg.Bytes.Length)
                poWriter.Write(oMsg.Bytes)
            Next
        Catch ex As Exception
            Trace.WriteLine(String.Format("MessageArray::BaseBuildMessageBytes Count: {0}, i: {1}, omsg=nothing: {2}, Error: {3}", moCol.Count, i, oMsg Is Nothing, ex.ToString, "Error"))
            Throw
        End Try

    End Sub
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMem As New IO.MemoryStream(pbData)
        Dim oReader As New IO.BinaryReader(oMem, System.Text.Encoding.UTF8)

        BaseParseMessageBytes(oReader)
    End Sub
    Protected Sub BaseParseMessageBytes(ByVal poReader As BinaryReader)
        Dim piCount As Int16
        Dim pbValue() As Byte
        Dim piLen As Integer
        Dim pnType As Int16
        Dim piMsgVersion As Int16
        Dim oMsg As Message

        ' Starts a fresh list so parsed members replace any existing ones instead of being
        ' appended.
        moCol = New ArrayList

        piCount = poReader.ReadInt16
        For i As Integer = 0 To piCount - 1
            pnType = poReader.ReadInt16
            piMsgVersion = poReader.ReadInt16
            piLen = poReader.ReadInt32
            ' Rejects a negative length or one longer than the bytes left, for example a declared
            ' 50 with only 40 remaining, before ReadBytes could return a short array.
            If piLen < 0 OrElse piLen > poReader.BaseStream.Length - poReader.BaseStream.Position Then
                Throw New EndOfStreamException("Message length exceeds array data.")
            End If
            pbValue = poReader.ReadBytes(piLen)

            ' Each member is rebuilt from its own type and version, then goes through Add, which
            ' skips Nothing and keeps the earliest timestamp.
            oMsg = GetMessageFromMessageType(pnType, piMsgVersion, pbValue)
            Add(oMsg)
        Next
    End Sub
    Protected Sub ListToXML(ByVal poNode As System.Xml.XmlNode)
        ' The Count attribute survives the InnerXml assignment below, which replaces only the
        ' child nodes with every member's XML concatenated.
        XMLUtil.SaveAttribute(poNode, "Count", moCol.Count.ToString)

        Dim sb As New System.Text.StringBuilder()
        Dim msg As Message
        For i As Integer = 0 To moCol.Count - 1
            msg = Me.Item(i)
            sb.Append(msg.ToXML)
        Next
        poNode.InnerXml = sb.ToString
    End Sub
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New XmlDocument
        Dim oElem As System.Xml.XmlNode

        oElem = oDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oElem)

        ListToXML(oElem)

        Return (oElem.OuterXml)
    End Function
End Class
