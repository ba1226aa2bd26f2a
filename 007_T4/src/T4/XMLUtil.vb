' Reads and writes XML through System.Xml. Typed SaveAttribute overloads turn numbers, booleans,
' characters, dates, byte arrays and their nullable forms into text, and all of them end in the
' four-argument string overload, which appends the attribute. GetAttribute is the reading side and
' falls back to a caller default instead of failing. The other shared methods pretty-print XML
' text, find nodes by XPath, add text elements, drop characters XML does not allow, escape and
' unescape the five predefined entities, and copy attributes and element trees into another node,
' which may belong to a different document.
Imports System.IO
Imports System.Text
Imports System.Xml

Namespace T4
  Public Class XMLUtil

#Region " Public Save Attribute methods "

    ''' <summary>
    ''' The non-nullable numeric, Char and Boolean overloads always write, because their ToString
    ''' never gives an empty string. The nullable overloads write nothing when the value is Nothing,
    ''' so the attribute is left out rather than written empty.
    ''' </summary>
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Int64)
      SaveAttribute(poNode, psName, psValue.ToString, False)
    End Sub
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Int64?)
      If psValue IsNot Nothing Then
        SaveAttribute(poNode, psName, psValue.Value.ToString, False)
      End If
    End Sub
    <CLSCompliant(False)>
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As UInt64)
      SaveAttribute(poNode, psName, psValue.ToString, False)
    End Sub
    <CLSCompliant(False)>
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As UInt64?)
      If psValue IsNot Nothing Then
        SaveAttribute(poNode, psName, psValue.Value.ToString, False)
      End If
    End Sub
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Int32)
      SaveAttribute(poNode, psName, psValue.ToString, False)
    End Sub
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Int32?)
      If psValue IsNot Nothing Then
        SaveAttribute(poNode, psName, psValue.Value.ToString, False)
      End If
    End Sub
    <CLSCompliant(False)>
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As UInt32)
      SaveAttribute(poNode, psName, psValue.ToString, False)
    End Sub
    <CLSCompliant(False)>
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As UInt32?)
      If psValue IsNot Nothing Then
        SaveAttribute(poNode, psName, psValue.Value.ToString, False)
      End If
    End Sub
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Int16)
      SaveAttribute(poNode, psName, psValue.ToString, False)
    End Sub
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Int16?)
      If psValue IsNot Nothing Then
        SaveAttribute(poNode, psName, psValue.Value.ToString, False)
      End If
    End Sub
    <CLSCompliant(False)>
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As UInt16)
      SaveAttribute(poNode, psName, psValue.ToString, False)
    End Sub
    <CLSCompliant(False)>
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As UInt16?)
      If psValue IsNot Nothing Then
        SaveAttribute(poNode, psName, psValue.Value.ToString, False)
      End If
    End Sub
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Byte)
      SaveAttribute(poNode, psName, psValue.ToString, False)
    End Sub
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Byte?)
      If psValue IsNot Nothing Then
        SaveAttribute(poNode, psName, psValue.Value.ToString, False)
      End If
    End Sub
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Char)
      SaveAttribute(poNode, psName, psValue.ToString, False)
    End Sub
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Char?)
      If psValue IsNot Nothing Then
        SaveAttribute(poNode, psName, psValue.Value.ToString, False)
      End If
    End Sub
    ''' <summary>
    ''' Double, Single and Decimal use ToString with the current culture, so 1.5 is written as "1,5"
    ''' under a culture whose decimal separator is a comma.
    ''' </summary>
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Double)
      SaveAttribute(poNode, psName, psValue.ToString, False)
    End Sub
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Double?)
      If psValue IsNot Nothing Then
        SaveAttribute(poNode, psName, psValue.Value.ToString, False)
      End If
    End Sub
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Single)
      SaveAttribute(poNode, psName, psValue.ToString, False)
    End Sub
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Single?)
      If psValue IsNot Nothing Then
        SaveAttribute(poNode, psName, psValue.Value.ToString, False)
      End If
    End Sub
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Decimal)
      SaveAttribute(poNode, psName, psValue.ToString, False)
    End Sub
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Decimal?)
      If psValue IsNot Nothing Then
        SaveAttribute(poNode, psName, psValue.Value.ToString, False)
      End If
    End Sub
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Boolean)
      SaveAttribute(poNode, psName, psValue.ToString, False)
    End Sub
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Boolean?)
      If psValue IsNot Nothing Then
        SaveAttribute(poNode, psName, psValue.Value.ToString, False)
      End If
    End Sub
    ''' <summary>
    ''' Dates use the round-trip "o" format, which keeps seven fractional-second digits and a Z or
    ''' offset according to the value's Kind, so the exact value can be parsed back.
    ''' </summary>
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Date)
      SaveAttribute(poNode, psName, String.Format("{0:o}", psValue), False)
    End Sub
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Date?)
      If psValue IsNot Nothing Then
        SaveAttribute(poNode, psName, String.Format("{0:o}", psValue.Value), False)
      End If
    End Sub
    ''' <summary>
    ''' Bytes become hyphen-separated hex pairs: {1, 171} gives "01-AB". An empty array gives an
    ''' empty string, so no attribute is added.
    ''' </summary>
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As Byte())
      If psValue IsNot Nothing Then
        SaveAttribute(poNode, psName, BitConverter.ToString(psValue), False)
      End If
    End Sub
    ''' <summary>
    ''' Nothing and the empty string both produce no attribute, because the final overload also
    ''' skips empty values when it is not forced.
    ''' </summary>
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As String)
      If psValue IsNot Nothing Then
        SaveAttribute(poNode, psName, psValue, False)
      End If
    End Sub
    ''' <summary>
    ''' Every attribute is created here. Null or empty values are skipped unless pbAlwaysAdd is
    ''' True. The attribute is built from poNode's OwnerDocument with no namespace, so poNode must
    ''' belong to a document. XmlAttributeCollection.Append removes any attribute of the same name
    ''' first, so saving one name twice keeps only the last value.
    ''' </summary>
    Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psValue As String, ByVal pbAlwaysAdd As Boolean)
      If (Not String.IsNullOrEmpty(psValue)) OrElse pbAlwaysAdd Then
        Dim loNewAttr As XmlAttribute = poNode.OwnerDocument.CreateAttribute(psName)
        loNewAttr.Value = psValue
        poNode.Attributes.Append(loNewAttr)
      End If
    End Sub

#End Region

#Region " Public GetAttribute "

    ''' <summary>
    ''' Returns psDefault when the node is Nothing, the attribute is missing, or the lookup throws.
    ''' The lookup throws for node kinds whose Attributes collection is Nothing, such as text nodes.
    ''' An attribute that is present but empty returns the empty string, not the default.
    ''' </summary>
    Public Shared Function GetAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psDefault As String) As String
      Try
        If poNode IsNot Nothing AndAlso poNode.Attributes(psName) IsNot Nothing Then
          Return poNode.Attributes(psName).Value
        Else
          Return psDefault
        End If
      Catch ex As Exception
        Return psDefault
      End Try
    End Function

#End Region

#Region " Public FormatXML "

    ''' <summary>
    ''' Only text whose first character is "&lt;" is parsed. Text with leading whitespace, and
    ''' anything LoadXml rejects, is returned unchanged. Valid XML is written indented to a memory
    ''' stream and read back as a string.
    ''' </summary>
    Public Shared Function FormatXML(ByVal psXML As String) As String
      If psXML.StartsWith("<") Then
        Dim loStream As New MemoryStream
        Dim loTW As New XmlTextWriter(loStream, System.Text.Encoding.Unicode)
        Dim loXML As New XmlDocument
        Try
          loXML.LoadXml(psXML)
          loTW.Formatting = System.Xml.Formatting.Indented
          loXML.WriteContentTo(loTW)
          loTW.Flush()
          loStream.Flush()
          ' Rewinding makes the reader start at the written content. The Return value is read
          ' before the Finally block closes the writer and the stream.
          loStream.Position = 0
          Return New StreamReader(loStream).ReadToEnd()
        Catch ex As Exception
          Return psXML
        Finally
          loTW.Close()
          loStream.Close()
        End Try
      Else
        Return psXML
      End If
    End Function

#End Region

#Region " Public GetNodeByID, GetNodeByName, AddTextNode "

    ''' <summary>
    ''' Runs the XPath from poNode and returns the first result whose id attribute equals psID, or
    ''' Nothing. Each result is cast to XmlElement, so the XPath must select elements only. A
    ''' missing id reads as an empty string, so an empty psID matches the first element that has no
    ''' id.
    ''' </summary>
    Public Shared Function GetNodeByID(ByVal poNode As XmlNode, ByVal psXPath As String, ByVal psID As String) As XmlNode
      Dim ploNodes As XmlNodeList = poNode.SelectNodes(psXPath)
      For Each loNode As XmlElement In ploNodes
        If loNode.GetAttribute("id") = psID Then
          Return loNode
        End If
      Next
      Return Nothing
    End Function
    ''' <summary>
    ''' Returns the first node, in document order, that the XPath selects from poNode, or Nothing
    ''' when none match.
    ''' </summary>
    Public Shared Function GetNodeByName(ByVal poNode As XmlNode, ByVal psXPath As String) As XmlNode
      Dim ploNodes As XmlNodeList = poNode.SelectNodes(psXPath)
      If ploNodes IsNot Nothing AndAlso ploNodes.Count > 0 Then
        Return ploNodes(0)
      Else
        Return Nothing
      End If
    End Function
    ''' <summary>
    ''' InnerText escapes markup, so "&lt;a&gt;" is stored as text and not as a child element.
    ''' poNode must belong to poDoc for AppendChild to accept the new node. The element is returned
    ''' so callers can add attributes to it.
    ''' </summary>
    Public Shared Function AddTextNode(ByVal poDoc As XmlDocument, ByVal poNode As XmlNode, ByVal psName As String, ByVal psText As String) As XmlNode
      Dim loNode As XmlNode = poDoc.CreateNode(XmlNodeType.Element, psName, "")
      loNode.InnerText = psText
      poNode.AppendChild(loNode)
      Return loNode
    End Function

#End Region

    ''' <summary>
    ''' Keeps only characters XML 1.0 allows: tab, line feed, carriage return, 0x20 to 0xD7FF,
    ''' 0xE000 to 0xFFFD, and surrogate halves that form a valid pair. For example, "A", char 1, "B"
    ''' becomes "AB". 0xFFFE, 0xFFFF and lone surrogates are dropped.
    ''' </summary>
    Public Shared Function StripInvalidChars(input As String) As String
      Dim s As New StringBuilder()
      Dim c As Integer
      For i As Integer = 0 To input.Length - 1
        c = AscW(input(i))
        ' A high surrogate is kept when a low one follows it. A low surrogate is kept when the
        ' character before it is a high one. So a pair at positions 1 and 2 passes the first test
        ' at 1 and the second test at 2.
        If c = 9 OrElse c = 10 OrElse c = 13 OrElse
          (c >= &H20 AndAlso c <= &HD7FF) OrElse       ' 0x20 - 0xD7FF
          (c >= &HE000 AndAlso c <= &HFFFD) OrElse      ' 0xE000 - 0xFFFD
          Char.IsSurrogatePair(input, i) OrElse (i > 0 AndAlso Char.IsSurrogatePair(input, i - 1)) Then     ' 0x10000 - 0x10FFFF as a surrogate pair
          s.Append(input(i))
        End If
      Next
      Return s.ToString()
    End Function

    ''' <summary>
    ''' Null, empty or whitespace-only input is returned unchanged. Example: a&lt;b &amp; "c"
    ''' becomes a&amp;lt;b &amp;amp; &amp;quot;c&amp;quot;.
    ''' </summary>
    Public Shared Function Escape(input As String) As String
      If String.IsNullOrWhiteSpace(input) Then Return input
      Dim ret As String = input
      ' "&" must be replaced first. Replacing it later would re-escape the entities just added,
      ' turning "<" into "&amp;lt;".
      ret = ret.Replace("&", "&amp;")
      ret = ret.Replace("""", "&quot;")
      ret = ret.Replace("'", "&apos;")
      ret = ret.Replace("<", "&lt;")
      ret = ret.Replace(">", "&gt;")
      Return ret
    End Function

    ''' <summary>
    ''' Reverses Escape for the same five entities. Null or whitespace-only input is returned
    ''' unchanged. Example: "&amp;lt;b&amp;gt;" becomes "&lt;b&gt;".
    ''' </summary>
    Public Shared Function Unescape(input As String) As String
      If String.IsNullOrWhiteSpace(input) Then Return input
      Dim ret As String = input
      ret = ret.Replace("&quot;", """")
      ret = ret.Replace("&apos;", "'")
      ret = ret.Replace("&lt;", "<")
      ret = ret.Replace("&gt;", ">")
      ' "&amp;" is decoded last, so "&amp;lt;" becomes "&lt;" rather than "<". Only these five
      ' named entities are decoded; numeric references stay as they are.
      ret = ret.Replace("&amp;", "&")
      Return ret
    End Function

    ''' <summary>
    ''' Each attribute is copied by name and value through the string SaveAttribute overload. As a
    ''' result, empty-valued attributes are not copied and the source's namespace URI is not carried
    ''' over. A destination attribute with the same name is replaced.
    ''' </summary>
    Public Shared Sub CopyAttributes(poSourceNode As XmlNode, poDestinationNode As XmlNode)
      For Each att As XmlAttribute In poSourceNode.Attributes
        SaveAttribute(poDestinationNode, att.Name, att.Value)
      Next
    End Sub

    ''' <summary>
    ''' Copies are appended after the destination's existing children, in source order, with one
    ''' level of recursion per element level. Because attributes pass through CopyAttributes, copied
    ''' elements lose any empty-valued attributes.
    ''' </summary>
    Public Shared Sub CopyChildNodes(poSourceNode As XmlNode, poDestinationNode As XmlNode)
      If poSourceNode.ChildNodes IsNot Nothing Then
        For Each loChild As XmlNode In poSourceNode.ChildNodes
          ' Text, CDATA, comment, whitespace and other non-element children are imported as they
          ' are. Each element child is rebuilt as a new element with the same name and no
          ' namespace, owned by the destination's document. Its attributes and descendants are
          ' copied recursively. poDestinationNode must belong to a document.
          If loChild.NodeType <> XmlNodeType.Element Then
            poDestinationNode.AppendChild(poDestinationNode.OwnerDocument.ImportNode(loChild, True))
            Continue For
          End If
          Dim loCopy As XmlNode = poDestinationNode.OwnerDocument.CreateNode(XmlNodeType.Element, loChild.Name, "")
          CopyAttributes(loChild, loCopy)
          CopyChildNodes(loChild, loCopy)
          poDestinationNode.AppendChild(loCopy)
        Next
      End If
    End Sub

  End Class
End Namespace
