Imports System.Text
Imports System.Xml

''' <summary>
''' Holds one record twice. maTagValuePairs keeps every piece in order and drives Message.
''' mdTagValueMap maps each tag to its value for lookups. Only the TagValue and TagValuePair setters
''' update both.
''' </summary>
Public Class FIXTagValue

  'Tag name constants
  Private Const mcTagValuePairDelimiter As Char = "|"c
  Private Const mcTagValueDelimiter As Char = "="c
  Private Const msTagNameOpen As String = "["
  Private Const msTagNameClose As String = "] "
  Private Const msTagValueOpen As String = " ("
  Private Const msTagValueClose As String = ")"
  Private Const msTagNameValueEqual As String = " = "
  Private Const mcDefaultBoundaryCharacter As Char = Chr(0)
  Private Const msXmlSchemaPath As String = "/fix/fields/field"
  Private Const msXmlSchemaAttribTagNumber As String = "number"
  Private Const msXmlSchemaAttribTagNumberName As String = "name"
  Private Const msXmlSchemaAttribTagValue As String = "enum"
  Private Const msXmlSchemaAttribTagValueName As String = "description"
  ''' <summary>
  ''' Any of '|', SOH (Chr(1)) or '^' ends a pair, so a value containing one of them is cut in two
  ''' when parsed.
  ''' </summary>
  Private mcDelimiters() As Char = {mcTagValuePairDelimiter, Chr(&H1), "^"c}

  ''' <summary>
  ''' Cursor for NextTagValuePair. It starts at 0, and neither Clear nor LoadRecord resets it.
  ''' </summary>
  Private miTagValuePairIndex As Integer
  Private mdTagValueMap As New Dictionary(Of Integer, String)
  Private maTagValuePairs As New List(Of String)
  Private mdTagValueDictionary As New Dictionary(Of Integer, FIXDictionary)
  ''' <summary>
  ''' Filled by TagValueDuple and TagValueDupleAdd, and read by TagValueDuples. It is separate from
  ''' the parsed pairs and never appears in Message.
  ''' </summary>
  Private moTagValuePairSegment As New StringBuilder

  Public Sub New()
    'Do nothing
  End Sub

  Public Sub New(ByVal psTagValueString As String)
    'This constructor always expects a string that can be parsed into tag and value pairs.  The
    '  string given to the constructor should already be trimed on both sides and the character
    '  signifying the end of the fix message should not be present.
    'Check the definition of string before processing

    LoadRecord(psTagValueString)
  End Sub

  ''' <summary>
  ''' Only the text between the first and second pcRecordBoundaryStart is parsed. With '#', the text
  ''' xx#35=D|55=A parses as 35=D|55=A.
  ''' </summary>
  Public Sub New(ByVal psTagValueString As String, ByVal pcRecordBoundaryStart As Char)
    'This constructor always expects a string that can be parsed into tag and value pairs.  The
    '  string given to the constructor should already be trimed on both sides and the character
    '  signifying the end of the fix message should not be present.
    'Check the definition of string before processing

    LoadRecord(psTagValueString, pcRecordBoundaryStart)
  End Sub

  ''' <summary>
  ''' The record is parsed before the dictionary loads. A blank path leaves the dictionary empty, so
  ''' Translate returns an empty string.
  ''' </summary>
  Public Sub New(ByVal psTagValueString As String, ByVal psDictionaryFile As String)
    'This constructor always expects a string that can be parsed into tag and value pairs.  The
    '  string given to the constructor should already be trimed on both sides and the character
    '  signifying the end of the fix message should not be present.
    'Check the definition of string before processing

    Me.New(psTagValueString)

    If (Not String.IsNullOrWhiteSpace(psDictionaryFile)) Then
      LoadDictionary(psDictionaryFile)
    End If
  End Sub

  ''' <summary>
  ''' Copies the pairs and map into new collections. The dictionary, the duple segment and the
  ''' cursor are not copied.
  ''' </summary>
  Public Sub New(ByVal poTagValue As FIXTagValue)
    For Each loPair As KeyValuePair(Of Integer, String) In poTagValue.mdTagValueMap
      mdTagValueMap.Add(loPair.Key, loPair.Value)
    Next
    For Each lsPair As String In poTagValue.maTagValuePairs
      maTagValuePairs.Add(lsPair)
    Next
  End Sub

#Region "TagValue Dictionary"
  ''' <summary>
  ''' Name holds the tag's name. Value maps enum values to descriptions and is Nothing for a field
  ''' with no child nodes.
  ''' </summary>
  Public Class FIXDictionary
    Private msTagName As String
    Private mdTagValueMap As Dictionary(Of String, String)

    Public Property Name As String
      Get
        Return msTagName
      End Get
      Set(ByVal value As String)
        msTagName = value
      End Set
    End Property

    Public Property Value As Dictionary(Of String, String)
      Get
        Return mdTagValueMap
      End Get
      Set(ByVal pdValue As Dictionary(Of String, String))
        mdTagValueMap = pdValue
      End Set
    End Property

    ''' <summary>
    ''' The argument is ignored. Reading returns Name and writing sets Name, whatever key is given.
    ''' </summary>
    Default Public Property e(ByVal psTagValue As String) As String
      Get
        Try
          Return Name
        Catch ex As Exception
          Return Nothing
        End Try
      End Get
      Set(ByVal value As String)
        Name = value
      End Set
    End Property
  End Class

  ''' <summary>
  ''' Returns Nothing when the tag is not in the dictionary.
  ''' </summary>
  Default Public ReadOnly Property [Dictionary](ByVal psTag As Integer) As String
    Get
      Try
        Return mdTagValueDictionary(psTag).Name
      Catch ex As Exception
        Return Nothing
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Returns Nothing when the tag or the value is absent, or when the tag has no value map.
  ''' </summary>
  Default Public ReadOnly Property [Dictionary](ByVal psTag As Integer, ByVal psTagValue As String) As String
    Get
      Try
        Return mdTagValueDictionary(psTag).Value(psTagValue)
      Catch ex As Exception
        Return Nothing
      End Try
    End Get
  End Property


  Public ReadOnly Property DictionaryEntries() As Integer
    Get
      Return mdTagValueDictionary.Count
    End Get
  End Property

  Public ReadOnly Property isDictionaryAvailable() As Boolean
    Get
      If DictionaryEntries > 0 Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property
#End Region

  Public Sub LoadDictionary(ByVal psDictionaryFile As String, Optional pbXML As Boolean = False)
    'XML format is 
    '<fix>
    '  <fields>
    '    <field name="Account" enum="Client" description="One of the standard values for account types (Tag=1)" />
    Dim loDocument As XmlDocument
    Dim loNode As XmlNode
    Dim loNodeList As XmlNodeList
    Dim loDictionary As FIXDictionary
    Dim liKey As Integer
    Dim loTagValueMap As Dictionary(Of String, String)

    Try
      loDocument = New XmlDocument()
      ' With no resolver, external DTDs or entities named in the document are not fetched.
      loDocument.XmlResolver = Nothing

      ' When pbXML is True, psDictionaryFile holds the XML text itself, not a path.
      If pbXML = True Then
        loDocument.LoadXml(psDictionaryFile)
      Else
        loDocument.Load(psDictionaryFile)
      End If

      loNodeList = loDocument.SelectNodes(msXmlSchemaPath)

      ' Cleared only after the document loads. A load failure keeps the previous dictionary, while
      ' a failure inside the loop leaves a partial one.
      mdTagValueDictionary.Clear()

      For Each loNode In loNodeList
        ' Each field needs number and name attributes, and each child needs enum and description.
        ' A missing attribute or a non-numeric number throws, which is traced and stops the load
        ' at that field.
        liKey = System.Convert.ToInt32(loNode.Attributes.GetNamedItem(msXmlSchemaAttribTagNumber).Value)

        loDictionary = New FIXDictionary()
        loDictionary(liKey.ToString) = loNode.Attributes.GetNamedItem(msXmlSchemaAttribTagNumberName).Value

        If loNode.ChildNodes.Count > 0 Then
          loTagValueMap = New Dictionary(Of String, String)

          For Each loChild As XmlNode In loNode.ChildNodes()
            loTagValueMap(loChild.Attributes.GetNamedItem(msXmlSchemaAttribTagValue).Value) = _
                loChild.Attributes.GetNamedItem(msXmlSchemaAttribTagValueName).Value
          Next

          loDictionary.Value = loTagValueMap
        Else
          loDictionary.Value = Nothing
        End If

        ' A repeated field number replaces the earlier entry.
        mdTagValueDictionary(liKey) = loDictionary
      Next
    Catch ex As Exception
      Trace.Write("FIXTagValue::LoadDictionary - Error: " & ex.ToString)
    Finally

    End Try
  End Sub

  ''' <summary>
  ''' The dictionary and the NextTagValuePair cursor are kept.
  ''' </summary>
  Public Sub Clear()
    mdTagValueMap.Clear()
    maTagValuePairs.Clear()
    moTagValuePairSegment.Clear()
  End Sub

  ''' <summary>
  ''' Returns Nothing, not an empty string, when no pairs are held. The record is then reloaded from
  ''' Message, whose trailing '|' yields an empty piece that is skipped.
  ''' </summary>
  Public Function Translate() As String
    Dim lsMessage As String = Nothing

    If mdTagValueMap.Count > 0 Then
      lsMessage = Translate(Me.Message)
    End If

    Return lsMessage
  End Function

  ''' <summary>
  ''' Writes one line per pair. With tag 35 named MsgType and D described as NewOrderSingle, 35=D
  ''' becomes [MsgType] 35 = D (NewOrderSingle). Returns an empty string when there is no dictionary
  ''' or psRecord is blank.
  ''' </summary>
  Public Function Translate(ByVal psRecord As String, Optional ByVal pbReloadRecord As Boolean = True) As String
    Dim lsMessage As New StringBuilder

    'Check that the dictionary has been loaded
    'XML format is 
    '<fix>
    '  <fields>
    '    <field name="Account" enum="Client" description="One of the standard values for account types (Tag=1)" />
    If (isDictionaryAvailable = True) AndAlso (Not String.IsNullOrWhiteSpace(psRecord)) Then
      Try
        Dim lsValue As String
        Dim lasTagValue() As String
        Dim lsTagValue As String
        Dim lsTranslation As String

        For Each lsValue In psRecord.Trim.Split(mcDelimiters)
          If (Not String.IsNullOrWhiteSpace(lsValue)) Then
            'Get tags and values
            lasTagValue = lsValue.Split("="c)

            '2nd char always is the tag name
            lsMessage.Append(msTagNameOpen)
            ' A piece without '=' is joined to the line before it. The trailing newline and '['
            ' are replaced by '|' and the piece, so 55=A|B ends as [Name] 55 = A|B. If it is the
            ' first piece, the replace range starts below zero, the exception is traced, and the
            ' text so far is returned without reloading.
            If lasTagValue.Length < 2 Then
              '1st check whether we ended up with a leading pipe (|) from our loop
              'AKA - this is not a tag value pair
              'Replace the leading '['-character with '|' and remove the preceding character 
              With New With {.ls = vbNewLine & msTagNameOpen}
                lsMessage.Replace(.ls, mcDelimiters(0) & lasTagValue(0), lsMessage.Length - .ls.Length, .ls.Length)

                lsMessage.Append(vbNewLine)
              End With
            Else
              ' A non-numeric tag throws, so output stops there and the record is not reloaded. A
              ' tag missing from the dictionary gives empty brackets.
              lsMessage.Append([Dictionary](System.Convert.ToInt32(lasTagValue(0))))
              lsMessage.Append(msTagNameClose)
              lsMessage.Append(lasTagValue(0))
              lsMessage.Append(msTagNameValueEqual)

              'Tag value is divider by the '=' character, but the values might have the equal sign as
              '  part of their definitions, which would cause the tag value to be split 
              Dim lsTag As String = Nothing
              Dim liStart As Integer

              ' Pieces after the first '=' are rejoined, so 58=a=b shows a=b. LoadRecord keeps
              ' only a for the same pair.
              If lasTagValue.Length > 2 Then
                For liStart = 1 To lasTagValue.Length - 1
                  If liStart > 1 Then
                    lsTag &= "="
                  End If
                  lsTag &= lasTagValue(liStart)
                Next
              Else
                lsTag = lasTagValue(1)
              End If

              'Get the value data
              lsTagValue = lsTag
              lsTranslation = [Dictionary](System.Convert.ToInt32(lasTagValue(0)), lsTagValue)
              lsMessage.Append(lsTagValue)

              If Not String.IsNullOrWhiteSpace(lsTranslation) Then
                lsMessage.Append(msTagValueOpen)
                lsMessage.Append(lsTranslation)
                lsMessage.Append(msTagValueClose)
              End If

              lsMessage.Append(vbNewLine)
            End If
          End If
        Next

        ' Replaces the held record with psRecord, parsed without boundary characters.
        If pbReloadRecord Then
          LoadRecord(psRecord)
        End If
      Catch ex As Exception
        Trace.Write("FIXTagValue::Translate - Error: " & ex.ToString)
      End Try
    End If

    Return lsMessage.ToString()
  End Function

  ''' <summary>
  ''' Always clears the held record first, so blank input leaves the object empty.
  ''' </summary>
  Public Sub LoadRecord( _
      ByVal psTagValueString As String, _
      Optional ByVal pcRecordBoundaryStart As Char = Nothing, _
      Optional ByVal pcRecordBoundaryEnd As Char = Nothing)


    Dim lasBuffer() As String
    Dim lsTagValuePair As String
    Dim lasTagValuePair() As String

    Try
      Clear()

      'Check that given string is valid
      If (Not String.IsNullOrWhiteSpace(psTagValueString)) Then
        'Check for boundaries
        If Not String.IsNullOrWhiteSpace(CStr(pcRecordBoundaryStart)) Then
          ' The Char default Chr(0) is not white space, so this split runs even when no boundary
          ' is given. It changes nothing unless the text holds a NUL.
          lasBuffer = psTagValueString.Split(pcRecordBoundaryStart)

          If lasBuffer.Length > 1 Then
            psTagValueString = lasBuffer(1).Trim
          End If
        End If

        ' Applied after the start cut. Only the text before the first end character is kept.
        If Not String.IsNullOrWhiteSpace(CStr(pcRecordBoundaryEnd)) Then
          lasBuffer = psTagValueString.Split(pcRecordBoundaryEnd)

          If lasBuffer.Length > 1 Then
            psTagValueString = lasBuffer(0).Trim
          End If
        End If

        lasBuffer = psTagValueString.Trim.Split(mcDelimiters)

        'Load tagValuePairs
        For Each lsTagValuePair In lasBuffer
          If Not String.IsNullOrWhiteSpace(lsTagValuePair) Then
            ' Pieces without '=' are kept here as well, so NumberOfTags counts them and Message
            ' emits them.
            maTagValuePairs.Add(lsTagValuePair)
          End If
        Next

        For Each lsTagValuePair In maTagValuePairs
          lasTagValuePair = lsTagValuePair.Trim.Split("="c)

          If lasTagValuePair.Length > 1 Then
            ' For a repeated tag the map keeps the last value, while the list keeps every copy.
            ' Text after a second '=' is dropped. A non-numeric tag throws, and the catch empties
            ' both list and map.
            mdTagValueMap(Convert.ToInt32(lasTagValuePair(0))) = lasTagValuePair(1)
          End If
        Next
      End If
    Catch ex As Exception
      mdTagValueMap.Clear()
      maTagValuePairs.Clear()

      Trace.Write("FIXTagValue::FIXTagValue - Error: " & ex.ToString())
    End Try
  End Sub

  ''' <summary>
  ''' Lets a String be assigned where a FIXTagValue is expected. Nothing stays Nothing, and any
  ''' other string is parsed.
  ''' </summary>
  Public Shared Widening Operator CType(ByVal psRecord As String) As FIXTagValue
    If (psRecord Is Nothing) Then
      Return Nothing
    Else
      Return New FIXTagValue(psRecord)
    End If
  End Operator

  Public Shadows Property FIXTagValue(ByVal psTagValue As Integer) As String
    Get
      Try
        Return TagValue(psTagValue)
      Catch ex As Exception
        Return Nothing
      End Try
    End Get
    Set(ByVal value As String)
      TagValue(psTagValue) = value
    End Set
  End Property

  ''' <summary>
  ''' Counts list pieces, including duplicates and pieces without '='. It can therefore differ from
  ''' the number of distinct tags.
  ''' </summary>
  Public ReadOnly Property NumberOfTags() As Integer
    Get
      Return maTagValuePairs.Count
    End Get
  End Property

  Public Property TagValue(ByVal psTag As Integer) As String
    Get
      Try
        Return mdTagValueMap(psTag)
      Catch ex As Exception
        Return Nothing
      End Try
    End Get
    Set(ByVal value As String)
      ' Only tags already present change, and a new tag is never added. When the tag repeats, only
      ' its first pair in the list is rewritten.
      If (mdTagValueMap.ContainsKey(psTag)) Then
        mdTagValueMap(psTag) = value

        For i As Integer = 0 To maTagValuePairs.Count - 1
          Dim lasBuffer() As String = maTagValuePairs.Item(i).Split("="c)

          If Convert.ToInt32(lasBuffer(0)) = psTag Then
            maTagValuePairs.Item(i) = psTag.ToString & "=" & value
            Exit For
          End If
        Next
      End If
    End Set
  End Property

  ''' <summary>
  ''' This is the live list. Changes made through it reach Message but not TagValue.
  ''' </summary>
  Public ReadOnly Property TagValuePairs() As List(Of String)
    Get
      Return maTagValuePairs
    End Get
  End Property

  Public ReadOnly Property TagValueDuples(Optional ByVal pbNoEndSeparator As Boolean = True) As String
    'This reads the individual tag value duples set with the TagValueDuple() property method
    Get
      ' Drops the delimiter added after the last duple, so 35=D|55=A| reads as 35=D|55=A.
      If (pbNoEndSeparator = True) AndAlso (moTagValuePairSegment.Length > 1) Then
        Return moTagValuePairSegment.ToString.Substring(0, moTagValuePairSegment.Length - 1)
      Else
        Return moTagValuePairSegment.ToString
      End If
    End Get
  End Property

  Public Property TagValuePair(ByVal piTagIndex As Integer) As String
    Get
      If (maTagValuePairs.Count > 0) AndAlso (piTagIndex > -1) AndAlso (piTagIndex < maTagValuePairs.Count) Then
        Return maTagValuePairs.Item(piTagIndex)
      Else
        Return Nothing
      End If
    End Get
    Set(ByVal Value As String)
      ' Out-of-range indexes are ignored without error.
      If (maTagValuePairs.Count > 0) AndAlso (piTagIndex > -1) AndAlso (piTagIndex < maTagValuePairs.Count) Then
        Call SaveTagValuePair(Value, piTagIndex)
      End If
    End Set
  End Property

  Public Function TagValueDupleAdd(ByVal psTagName As String, ByVal psTagValue As String, Optional ByVal pcTagValueDelimiter As Char = "|"c) As Boolean
    ' An empty name or value appends nothing and returns False. TagValueDuple has no such check.
    If (Not String.IsNullOrEmpty(psTagName)) AndAlso (Not String.IsNullOrEmpty(psTagValue)) Then
      moTagValuePairSegment.Append(psTagName)
      'All TagValue pairs are separated by the '=' character
      moTagValuePairSegment.Append(mcTagValueDelimiter)
      moTagValuePairSegment.Append(psTagValue)
      moTagValuePairSegment.Append(pcTagValueDelimiter)

      Return True
    Else
      Return False
    End If
  End Function

  Public Sub TagValueDuple(ByVal psTagName As String, ByVal psTagValue As String, Optional ByVal pcTagValueDelimiter As Char = "|"c)
    moTagValuePairSegment.Append(psTagName)
    'All TagValue pairs are separated by the '=' character
    moTagValuePairSegment.Append(mcTagValueDelimiter)
    moTagValuePairSegment.Append(psTagValue)
    moTagValuePairSegment.Append(pcTagValueDelimiter)
  End Sub

  Public Property FirstTagValuePair() As String
    'This reads the entire tag value pair message as it was orginally set
    'Please note that to set this information, first set the appropriate TagValuePair() property
    Get
      ' The expression is always 0, and the cursor is left unchanged.
      Return TagValuePair(miTagValuePairIndex - miTagValuePairIndex)
    End Get
    Set(ByVal value As String)
      TagValuePair(miTagValuePairIndex - miTagValuePairIndex) = value
    End Set
  End Property

  Public Property NextTagValuePair() As String
    'This reads the entire tag value pair message as it was orginally set
    'Please note that to set this information, first set the appropriate TagValuePair() property
    Get
      ' The cursor starts at 0 and advances before reading, so the first call after loading
      ' returns pair 1. Past the end the cursor steps back and every call returns Nothing.
      miTagValuePairIndex += 1

      If miTagValuePairIndex < maTagValuePairs.Count Then
        Return TagValuePair(miTagValuePairIndex)
      Else
        miTagValuePairIndex -= 1

        Return Nothing
      End If
    End Get
    Set(ByVal Value As String)
      ' Shares the cursor with the getter, so reads and writes move one position.
      miTagValuePairIndex += 1

      If miTagValuePairIndex < maTagValuePairs.Count Then
        TagValuePair(miTagValuePairIndex) = Value
      Else
        miTagValuePairIndex -= 1
      End If
    End Set
  End Property

  Public Property LastTagValuePair() As String
    'This reads the entire tag value pair message as it was orginally set
    'Please note that to set this information, first set the appropriate TagValuePair() property
    Get
      ' An empty record gives index -1 and returns Nothing.
      Return TagValuePair(maTagValuePairs.Count - 1)
    End Get
    Set(ByVal value As String)
      TagValuePair(maTagValuePairs.Count - 1) = value
    End Set
  End Property

  ''' <summary>
  ''' The tag in psValue must already be in the map but need not be the tag at piIndex. Text without
  ''' '=' is ignored. A non-numeric tag throws FormatException to the caller.
  ''' </summary>
  Private Sub SaveTagValuePair(ByVal psValue As String, ByVal piIndex As Integer)
    'Either property was set without dimension or last property
    If psValue Is Nothing Then
      Exit Sub
    End If

    Dim lasKeyValue As String() = psValue.Trim.Split("="c)

    If lasKeyValue.Length > 1 Then
      If mdTagValueMap.ContainsKey(Convert.ToInt32(lasKeyValue(0))) = True Then
        mdTagValueMap(Convert.ToInt32(lasKeyValue(0))) = lasKeyValue(1)
        maTagValuePairs.Item(piIndex) = psValue
      End If
    End If
  End Sub

  ''' <summary>
  ''' Rebuilt from the list, not the map, with the delimiter after every pair including the last, as
  ''' in 35=D|55=A|. Ignored tags are matched as text, so 35 does not skip a pair stored as " 35".
  ''' </summary>
  Public Shadows ReadOnly Property Message(Optional ByVal psTagsIgnore() As String = Nothing, Optional ByVal pcDelimiter As Char = "|"c) As String
    'Builds tag value pair message
    ' USES THE DEFAULT PIPE SEPARATOR unless overwritten
    Get
      Dim loBuffer As New StringBuilder
      Dim lcDelimiter As Char

      Try
        lcDelimiter = mcTagValuePairDelimiter

        If pcDelimiter <> lcDelimiter Then
          lcDelimiter = pcDelimiter
        End If

        For Each lsTagValue As String In maTagValuePairs
          If psTagsIgnore IsNot Nothing Then
            Dim lasBuffer() As String = lsTagValue.Split("="c)
            Dim lbFound As Boolean = False

            For Each p As String In psTagsIgnore
              If p = lasBuffer(0) Then
                lbFound = True
                Exit For
              End If
            Next

            If lbFound = True Then
              Continue For
            End If
          End If

          loBuffer.Append(lsTagValue)
          loBuffer.Append(lcDelimiter)
        Next
      Catch ex As Exception

      End Try

      Return loBuffer.ToString()
    End Get
  End Property

End Class
