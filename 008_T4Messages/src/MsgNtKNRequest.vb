' Carries a request made of an integer OpCode and a string Parameter, tagged with a DataType that
' InitMessageData sets to REQUEST_DATA. BuildMessageBytes sends a one-object JSON array.
' ParseMessageBytes keeps JSON text whole in DataType; for other text it reads the Key and Value
' attributes from the children of the XML document's first node. BuildMessageXML writes the values
' as attributes, with lowercase opcode and parameter names.
Imports System.Xml
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' MsgNtKNRequest
''' Initiator:	client
''' Security Token:	required
''' </summary>
''' <remarks>
''' </remarks>
Public Class MsgNtKNRequest : Inherits Message

#Region " Private Constants "

    Private Const mciMessageVersion As Short = 1

#End Region

#Region " Private Members "

    Public DataType As String
    Public OpCode As Integer
    Public Parameter As String

#End Region

#Region " Constructors "

    Public Sub New()
        MyBase.New(MessageType.NtKNRequest, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, _
     ByVal pbData() As Byte)
        MyBase.New(MessageType.NtKNRequest, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, _
         True, True)
    End Sub

#End Region

#Region " Overridable Methods "

    Protected Overrides Sub InitMessageData()
        DataType = "REQUEST_DATA"
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lsBuf As New StringBuilder
        lsBuf.Append("[{")
        lsBuf.AppendFormat("""data_type"":""{0}"",", DataType)
        ' OpCode goes out unquoted as a JSON number, unlike the string fields; DataType
        ' REQUEST_DATA, OpCode 7 and Parameter x give
        ' [{"data_type":"REQUEST_DATA","opcode":7,"parameter":"x"}].
        lsBuf.AppendFormat("""opcode"":{0},", OpCode)
        lsBuf.AppendFormat("""parameter"":""{0}""", Parameter)
        lsBuf.Append("}]")
        Return System.Text.Encoding.UTF8.GetBytes(lsBuf.ToString)
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim lsData As String = System.Text.Encoding.UTF8.GetString(pbData)

        If lsData.StartsWith("[") Then
            DataType = lsData
        ElseIf lsData <> "" Then
            Dim loXmlDocument As XmlDocument = New XmlDocument()
            loXmlDocument.LoadXml(lsData)

            ' Move to the root level node.
            Dim loData As XmlNode = loXmlDocument.FirstChild ' moves to <metaData>

            ' Each child is a row record with attributes as data values
            For Each loNode As XmlNode In loData.ChildNodes
                Dim lsKey As String = XMLUtil.GetAttribute(loNode, "Key", "")
                ' Unknown keys are ignored, and a repeated key leaves the last Value.
                Select Case lsKey
                    Case "data_type"
                        DataType = XMLUtil.GetAttribute(loNode, "Value", "")
                    Case "opcode"
                        ' CInt turns a Value of "7" into 7; an empty or non-numeric Value makes
                        ' CInt throw, which ends parsing.
                        OpCode = CInt(XMLUtil.GetAttribute(loNode, "Value", ""))
                    Case "parameter"
                        Parameter = XMLUtil.GetAttribute(loNode, "Value", "")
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
        XMLUtil.SaveAttribute(loXmlNode, "opcode", OpCode.ToString)
        XMLUtil.SaveAttribute(loXmlNode, "parameter", Parameter)

        Return loXmlNode.OuterXml

    End Function

#End Region

End Class
