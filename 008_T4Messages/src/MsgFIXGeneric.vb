Imports System.Text
Imports System.Xml

''' <summary>
''' Contains Generic FIX message. This message can hold any unsupported message.
''' </summary>
Public Class MsgFIXGeneric
    Inherits MsgFIXBase

    ''' <summary>This member holds the unsupported message tags recieved from till system</summary>
    Public Tags As List(Of FIXTag)

    ''' <summary>Creates a new instance of the class</summary>
    Public Sub New()
        MyBase.New(MessageType.FIXGeneric, MessageCategory.Misc)
    End Sub

    ''' <summary>Creates a new instance of the class using the given data</summary>
    ''' <param name="piMessageVersion">The MessageVersion of the new message</param>
    ''' <param name="pbData">The data to use to initialize the new class</param>
    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.FIXGeneric, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>Initializes the class members</summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()

        ' Starts empty on each initialisation; ParseTag appends to it.
        Tags = New List(Of FIXTag)
    End Sub

    ''' <summary>Populates MessageBytes from class members</summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lsMessage As New StringBuilder
        lsMessage.Append(BaseBuildMessage())

        ' Tags follow the base header in list order, so a received message is rebuilt in the
        ' order its tags arrived.
        For Each loTag In Tags
            AddTag(lsMessage, System.Convert.ToString(loTag.Tag), loTag.Value)
        Next

        Return System.Text.Encoding.ASCII.GetBytes(lsMessage.ToString)
    End Function

    ''' <summary>Adds every received tag to the Tags list</summary>
    Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean
        ' Creates the list if it is Nothing, so no incoming tag is dropped.
        If Me.Tags Is Nothing Then Me.Tags = New List(Of FIXTag)
        ' Every tag is kept, duplicates included, and True reports it as consumed.
        Me.Tags.Add(New T4.Messages.FIXTag(piTag, psValue))
        Return True
    End Function

    ''' <summary>Return the XML containing all data members</summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim loXMLDoc = New XmlDocument
        Dim loNode As XmlNode
        loNode = loXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")

        loXMLDoc.AppendChild(loNode)

        SaveBaseAttributes(loNode)

        For Each loTag In Me.Tags
            XMLUtil.SaveAttribute(loNode, System.Convert.ToString(loTag.Tag), loTag.Value)
        Next loTag

        Return loNode.OuterXml
    End Function

End Class
