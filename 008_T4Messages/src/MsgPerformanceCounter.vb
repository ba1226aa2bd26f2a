' Describes a set of performance counters published by one server application under one category
' and description. Counters live in a Hashtable keyed by name and instance joined with an
' underscore, so Add keeps only the first counter for each name/instance pair, and Item looks one
' up by the same key. BuildMessageBytes writes the header fields and then every counter, using
' BinaryWriter's length-prefixed strings and 32-bit integers. ParseMessageBytes rebuilds the table
' in the same field order, and BuildMessageXML gives each counter its own element.
Option Strict On
Option Explicit On 

Imports System.IO
Imports System.Text

Public Class MsgPerformanceCounter
    Inherits Message

#Region " Message Format Version "

    Private Const mciMessageVersion As Int16 = 1

#End Region

#Region " Declarations "

    Public ServerID As String
    Public Application As Definitions.Application
    Public Category As String
    Public Description As String

    ''' <summary>
    ''' Keys are formatted as name_instance, so name "CPU" with instance "1" is stored under
    ''' "CPU_1".
    ''' </summary>
    Private moHash As Hashtable 	'Of Counter

#End Region

#Region " Constructors "

    Public Sub New()

        MyBase.New(MessageType.PerformanceCounter, MessageCategory.Misc, mciMessageVersion)

    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)

        MyBase.New(MessageType.PerformanceCounter, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)

    End Sub

#End Region

#Region " Overrides "

    Protected Overrides Sub InitMessageData()

        ServerID = ""
        Category = ""
        Description = ""
        moHash = New Hashtable()

    End Sub

    Public Sub Add(ByVal psName As String, _
                   ByVal psDescription As String, _
                   ByVal penType As Definitions.PerformanceCtrType, _
                   ByVal psInstance As String)

        SyncCtl.EnterLock("MsgPerformanceCounter::Add")

        Try

            ' A second Add for the same name and instance is ignored, so the first description and
            ' type are kept. The check and the insert both run inside the SyncCtl lock.
            If Not moHash.Contains(String.Format("{0}_{1}", psName, psInstance)) Then

                moHash.Add(String.Format("{0}_{1}", psName, psInstance), _
                           New Counter(psName, _
                                       psDescription, _
                                       penType, _
                                       psInstance))

            End If

        Finally

            SyncCtl.ExitLock("MsgPerformanceCounter::Add")

        End Try

    End Sub

    Default Public ReadOnly Property Item(ByVal psName As String, _
                                  ByVal psInstance As String) As Counter

        Get

            ' Hashtable returns Nothing for a missing key, so an unknown name and instance yields
            ' Nothing rather than an exception.
            Item = DirectCast(moHash.Item(String.Format("{0}_{1}", psName, psInstance)), Counter)

        End Get

    End Property

    ''' <summary>
    ''' Enumerates the counters only, not the keys, in the Hashtable's own order rather than
    ''' insertion order.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator

        Return moHash.Values.GetEnumerator()

    End Function

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMemoryStream As MemoryStream
        Dim loWriter As BinaryWriter
        Dim loCounter As Counter

        loMemoryStream = New MemoryStream()
        loWriter = New BinaryWriter(loMemoryStream, Encoding.UTF8)

        loWriter.Write(Message.IfNull(ServerID, ""))
        loWriter.Write(Convert.ToInt32(Application))
        loWriter.Write(Message.IfNull(Category, ""))
        loWriter.Write(Message.IfNull(Description, ""))
        ' The count comes from the table, so it equals the number of entries the loop below
        ' writes.
        loWriter.Write(moHash.Count)

        ' Counters go onto the wire in the Hashtable's order. The parser does not depend on that
        ' order because it rebuilds the table by key.
        For Each loCounter In moHash.Values

            loWriter.Write(Message.IfNull(loCounter.Name, ""))
            loWriter.Write(Message.IfNull(loCounter.Description, ""))
            loWriter.Write(Convert.ToInt32(loCounter.CounterType))
            loWriter.Write(Message.IfNull(loCounter.Instance, ""))

        Next

        Return loMemoryStream.ToArray()

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loMemoryStream As MemoryStream
        Dim loReader As BinaryReader
        Dim liIndex As Integer
        Dim liCount As Integer
        Dim lsName As String
        Dim lsDescription As String
        Dim loType As Definitions.PerformanceCtrType
        Dim lsInstance As String

        loMemoryStream = New MemoryStream(pbData)
        loReader = New BinaryReader(loMemoryStream, Encoding.UTF8)

        ' A new table replaces any earlier contents before parsing.
        moHash = New Hashtable()

        ServerID = loReader.ReadString()
        Application = CType(loReader.ReadInt32(), Definitions.Application)
        Category = loReader.ReadString()
        Description = loReader.ReadString()

        liCount = loReader.ReadInt32()

        For liIndex = 0 To liCount - 1

            lsName = loReader.ReadString()
            lsDescription = loReader.ReadString()
            loType = CType(loReader.ReadInt32(), Definitions.PerformanceCtrType)
            lsInstance = loReader.ReadString()

            ' Unlike Add, this calls Hashtable.Add without a check, so a payload that repeats a
            ' name and instance pair raises an exception on the second one.
            moHash.Add(String.Format("{0}_{1}", lsName, lsInstance), _
                       New Counter(lsName, _
                                   lsDescription, _
                                   loType, _
                                   lsInstance))

        Next

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loDoc As Xml.XmlDocument
        Dim loNode As Xml.XmlNode
        Dim loChild As Xml.XmlNode
        Dim loCounter As Counter

        loDoc = New Xml.XmlDocument()
        loNode = loDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        loDoc.AppendChild(loNode)
        XMLUtil.SaveAttribute(loNode, "ServerID", ServerID)
        XMLUtil.SaveAttribute(loNode, "Application", Application.ToString)
        XMLUtil.SaveAttribute(loNode, "Category", Category)
        XMLUtil.SaveAttribute(loNode, "Description", Description)
        XMLUtil.SaveAttribute(loNode, "Count", moHash.Count.ToString)

        For Each loCounter In moHash.Values

            loChild = loDoc.CreateNode(Xml.XmlNodeType.Element, "Counter", "")
            loNode.AppendChild(loChild)
            XMLUtil.SaveAttribute(loChild, "Name", loCounter.Name)
            XMLUtil.SaveAttribute(loChild, "Description", loCounter.Description)
            XMLUtil.SaveAttribute(loChild, "CounterType", loCounter.CounterType.ToString)
            XMLUtil.SaveAttribute(loChild, "Instance", loCounter.Instance)

        Next

        Return XMLUtil.FormatXML(loNode.OuterXml)

    End Function

#End Region

#Region " Embedded classes "

    Public Class Counter

        Public Name As String
        Public Description As String
        Public CounterType As Definitions.PerformanceCtrType
        Public Instance As String

        ''' <summary>
        ''' Friend, so Counter objects are created only inside this assembly, through Add or
        ''' parsing.
        ''' </summary>
        Friend Sub New(ByVal psName As String, _
                       ByVal psDescription As String, _
                       ByVal penType As Definitions.PerformanceCtrType, _
                       ByVal psInstance As String)

            Name = psName
            Description = psDescription
            CounterType = penType
            Instance = psInstance

        End Sub

    End Class

#End Region

End Class
