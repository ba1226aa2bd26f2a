' Represents a FIX resend request that names a sequence-number range through two string fields,
' BeginSeqNo and EndSeqNo. BuildMessageBytes appends both to the base header for each listed
' version, ParseTag fills them from tags 7 and 16, and BuildMessageXML saves them as attributes.
Imports T4.Utils
Imports System.Xml
Imports System.Text
Public Class MsgFIXResendRequest
    Inherits MsgFIXBase

    Public BeginSeqNo As String
    Public EndSeqNo As String

    Public Sub New()
        MyBase.New(MessageType.FIXResendRequest, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXResendRequest, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        BeginSeqNo = ""
        EndSeqNo = ""

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim str As StringBuilder
        str = New StringBuilder
        str.Append(BaseBuildMessage())

        ' Every listed version writes BeginSeqNo then EndSeqNo in that order; a version not listed
        ' gets only the base tags.
        Select Case MessageVersion
            Case 2
                AddTag(str, FIXUtil.Tags.BeginSeqNo, BeginSeqNo)
                AddTag(str, FIXUtil.Tags.EndSeqNo, EndSeqNo)
            Case FIXUtil.FixMessageVersion.EurexEMDI
                AddTag(str, FIXUtil.Tags.BeginSeqNo, BeginSeqNo)
                AddTag(str, FIXUtil.Tags.EndSeqNo, EndSeqNo)
            Case 4
                AddTag(str, FIXUtil.Tags.BeginSeqNo, BeginSeqNo)
                AddTag(str, FIXUtil.Tags.EndSeqNo, EndSeqNo)
            Case 5
                AddTag(str, FIXUtil.Tags.BeginSeqNo, BeginSeqNo)
                AddTag(str, FIXUtil.Tags.EndSeqNo, EndSeqNo)
            Case 6
                AddTag(str, FIXUtil.Tags.BeginSeqNo, BeginSeqNo)
                AddTag(str, FIXUtil.Tags.EndSeqNo, EndSeqNo)
            Case 7
                AddTag(str, FIXUtil.Tags.BeginSeqNo, BeginSeqNo)
                AddTag(str, FIXUtil.Tags.EndSeqNo, EndSeqNo)
            Case 8
                AddTag(str, FIXUtil.Tags.BeginSeqNo, BeginSeqNo)
                AddTag(str, FIXUtil.Tags.EndSeqNo, EndSeqNo)


        End Select

        Return Encoding.ASCII.GetBytes(str.ToString())
    End Function

    ''' <summary>
    ''' Only tags 7 and 16 are claimed, and their values are stored as given without numeric
    ''' conversion; every other tag returns False.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        Select Case piTag
            Case 7 : BeginSeqNo = psValue
            Case 16 : EndSeqNo = psValue
            Case Else
                Return False
        End Select

        Return True
    End Function


    ''' <summary>
    ''' Adds the two sequence fields after the base attributes and returns the root element's
    ''' markup.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim objDom As XmlDocument

        objDom = New XmlDocument
        Dim objRoot As XmlNode = objDom.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        objDom.AppendChild(objRoot)

        SaveBaseAttributes(objRoot)
        XMLUtil.SaveAttribute(objRoot, "BeginSeqNo", BeginSeqNo)
        XMLUtil.SaveAttribute(objRoot, "EndSeqNo", EndSeqNo)

        Return objRoot.OuterXml
    End Function

End Class
