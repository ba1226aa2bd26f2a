Imports System.Text
Imports System.Xml

''' <summary>
''' Contain Free Text message
''' </summary>
Public Class MsgFIXFreeText
       Inherits MsgFIXBase

	''' <summary>The content of the free text message</summary>
	Public Text As String

       ''' <summary>Creates a new instance of the class</summary>
       Public Sub New()
           MyBase.New(MessageType.FIXFreeText, MessageCategory.Misc)
       End Sub

       ''' <summary>Creates a new instance of the class using the given data</summary>
       ''' <param name="piMessageVersion">The MessageVersion of the new message</param>
       ''' <param name="pbData">The data to use to initialize the new class</param>
       Public Sub New(piMessageVersion As Short, pbData() As Byte)
           MyBase.New(MessageType.FIXFreeText, MessageCategory.Misc, piMessageVersion, pbData)
       End Sub

       ''' <summary>Initializes the class members</summary>
       Protected Overrides Sub InitMessageData()
           BaseInitMessageData()

           Text = ""
       End Sub

       ''' <summary>Populates MessageBytes from class members</summary>
       Protected Overrides Function BuildMessageBytes() As Byte()
           ' Only Text is encoded, with no BaseBuildMessage header, so the payload is the bare
           ' text. ASCII encoding turns each non-ASCII character into '?'.
           Return System.Text.Encoding.ASCII.GetBytes(Text)
       End Function

       ''' <summary>Populates class members from MessageBytes</summary>
       Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
           ' The whole payload becomes Text, the inverse of BuildMessageBytes; bytes above 127
           ' decode as '?'.
           Text = System.Text.Encoding.ASCII.GetString(pbData)
       End Sub

       ''' <summary>
       ''' Allows a sub class to parse a TAG (tag, value) and assign it to the proper class.
       ''' </summary>
       ''' <param name="piTag">Tag to parse.</param>
       ''' <param name="psValue">Value of the tag.</param>
       ''' <returns>The return value indicates whether the tag was supported by this function.</returns>
       Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean
           ' Returns False for every tag because the text arrives whole through
           ' ParseMessageBytes, not as tags.
           Return False
       End Function

       ''' <summary>Return the XML containing all data members</summary>
       Protected Overrides Function BuildMessageXML() As String
           Dim loXMLDoc = New XmlDocument
           Dim loNode As XmlNode
           loNode = loXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")

           loXMLDoc.AppendChild(loNode)
           ' Only Text is written here; SaveBaseAttributes is not called, unlike the other
           ' messages.
           XMLUtil.SaveAttribute(loNode, "Text", Text)

           Return loNode.OuterXml
       End Function
End Class
