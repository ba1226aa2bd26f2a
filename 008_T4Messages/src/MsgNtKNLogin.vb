' Carries login credentials (a login ID, password and organization) plus a DataType tag that
' InitMessageData sets to LOGIN_DATA. Outgoing bytes are a one-object JSON array built by string
' formatting. ParseMessageBytes accepts either JSON text, which it keeps whole in DataType, or an
' XML document whose child elements each carry a Key and Value attribute pair. BuildMessageXML
' shows the four values as attributes.
Imports System.Xml
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' MsgNtKNLogin
''' Initiator:	client
''' Security Token:	required
''' </summary>
''' <remarks>
''' </remarks>
Public Class MsgNtKNLogin : Inherits Message

#Region " Private Constants "

    Private Const mciMessageVersion As Short = 1

#End Region

#Region " Private Members "

    Public DataType As String
    Public LoginID As String
    Public Password As String
    Public Organization As String

#End Region

#Region " Constructors "

    Public Sub New()
        MyBase.New(MessageType.NtKNLogin, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, _
     ByVal pbData() As Byte)
        MyBase.New(MessageType.NtKNLogin, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, _
         True, True)
    End Sub

#End Region

#Region " Overridable Methods "

    Protected Overrides Sub InitMessageData()
        DataType = "LOGIN_DATA"
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lsBuf As New StringBuilder
        ' Each value is placed inside quotes as given, and a Nothing value formats as an empty
        ' string; with DataType LOGIN_DATA, LoginID u, Password p and Organization o the result is
        ' [{"data_type":"LOGIN_DATA","login_id":"u","password":"p","org":"o"}].
        lsBuf.Append("[{")
        lsBuf.AppendFormat("""data_type"":""{0}"",", DataType)
        lsBuf.AppendFormat("""login_id"":""{0}"",", LoginID)
        lsBuf.AppendFormat("""password"":""{0}"",", Password)
        lsBuf.AppendFormat("""org"":""{0}""", Organization)
        lsBuf.Append("}]")
        Return System.Text.Encoding.UTF8.GetBytes(lsBuf.ToString)
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim lsData As String = System.Text.Encoding.UTF8.GetString(pbData)

        ' Text starting with "[" is not parsed: the whole string is stored in DataType and the
        ' other fields keep their values. Empty text changes nothing.
        If lsData.StartsWith("[") Then
            DataType = lsData
        ElseIf lsData <> "" Then
            Dim loXmlDocument As XmlDocument = New XmlDocument()
            loXmlDocument.LoadXml(lsData)

            ' Move to the root level node.
            Dim loData As XmlNode = loXmlDocument.FirstChild ' moves to <metaData>

            ' Each child is a row record with attributes as data values
            For Each loNode As XmlNode In loData.ChildNodes
                ' Keys other than the four below are skipped, and when a key repeats, the Value of
                ' the last node with that key is kept.
                Dim lsKey As String = XMLUtil.GetAttribute(loNode, "Key", "")
                Select Case lsKey
                    Case "data_type"
                        DataType = XMLUtil.GetAttribute(loNode, "Value", "")
                    Case "login_id"
                        LoginID = XMLUtil.GetAttribute(loNode, "Value", "")
                    Case "password"
                        Password = XMLUtil.GetAttribute(loNode, "Value", "")
                    Case "org"
                        Organization = XMLUtil.GetAttribute(loNode, "Value", "")
                End Select
            Next
        End If
    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loXmlDocument As New XmlDocument
        Dim loXmlNode As XmlNode = _
         loXmlDocument.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        loXmlDocument.AppendChild(loXmlNode)

        XMLUtil.SaveAttribute(loXmlNode, "DataType", DataType)
        XMLUtil.SaveAttribute(loXmlNode, "LoginID", LoginID)
        XMLUtil.SaveAttribute(loXmlNode, "Password", Password)
        XMLUtil.SaveAttribute(loXmlNode, "Organization", Organization)

        Return loXmlNode.OuterXml

    End Function

#End Region

End Class
