' Carries an arbitrary byte array as its payload, passed through unchanged in both directions,
' with Text decoding it as UTF-8 for display and XML.
Imports T4.Messages
Imports System.Text
Public Class MsgRawData
    Inherits Message

    Private Const mciMessageVersion As Int16 = 1
    ''' <summary>
    ''' Nothing until set by the byte or text constructor or by parsing; the parameterless
    ''' constructor leaves it unset.
    ''' </summary>
    Private mbData() As Byte

#Region " Construction/Init "
    Public Sub New()
        MyBase.New(MessageType.RawData, MessageCategory.Misc, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.RawData, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
    End Sub
    Public Sub New(ByVal psText As String)
        MyBase.New(MessageType.RawData, MessageCategory.Misc, mciMessageVersion)
        ' ASCIIEncoding.UTF8 is the shared Encoding.UTF8, so text is stored as UTF-8 bytes, not
        ' ASCII.
        mbData = System.Text.ASCIIEncoding.UTF8.GetBytes(psText)
    End Sub
    Public Sub New(ByVal pbData() As Byte)
        MyBase.New(MessageType.RawData, MessageCategory.Misc, mciMessageVersion)
        Me.mbData = pbData
    End Sub
    Protected Overrides Sub InitMessageData()

    End Sub

#End Region

    Public ReadOnly Property Text() As String
        Get
            Dim psOutput As String
            ' Any decoding failure, including an unset mbData, yields an empty string.
            Try
                psOutput = ASCIIEncoding.UTF8.GetString(mbData)
            Catch ex As Exception
                psOutput = ""
            End Try
            Return (psOutput)
        End Get
    End Property

#Region " Serialization "

    Protected Overrides Function BuildMessageBytes() As Byte()
        ' Returns the stored array itself, so changes made to an array passed to the byte
        ' constructor or parser show up in later serializations.
        Return (Me.mbData)
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Me.mbData = pbData
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New System.Xml.XmlDocument
        Dim oElem As System.Xml.XmlNode

        oElem = oDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oElem)
        XMLUtil.SaveAttribute(oElem, "Text", Me.Text)

        Return oElem.OuterXml
    End Function
#End Region

End Class
