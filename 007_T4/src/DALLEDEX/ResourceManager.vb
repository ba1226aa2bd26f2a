' Looks up display strings for the current language and tracks which languages exist. The shared
' constructor builds the culture table from a local languages.xml, or from a web copy when that
' fails, and keeps only names the runtime knows. It then selects the thread's UI culture, or
' en-US. Every GetResourceString overload funnels into one of two core versions. The formatted one
' wraps the plain one, which asks the current ResourceCulture, falls back to the embedded
' resources and records misses. WildCardTranslation strips bracketed values out of a key before
' lookup and puts them back afterwards.
Imports System.Reflection
Imports System.Resources
Imports System.Threading
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Xml
Imports System.Globalization
Imports System.Configuration

Namespace DALLEDEX
    Public Class ResourceManager
        Const WebURL As String = "http://server.example/lang/"
        Public Const DefaultLanguage As String = "en-US"
        Const TestLanguage As String = "Test"

        ''' <summary>
        ''' Embedded resource table in this assembly. It is consulted only when a culture other than
        ''' the default or test culture gives back the key unchanged.
        ''' </summary>
        Private Shared moResourceManager As System.Resources.ResourceManager = New System.Resources.ResourceManager("DALLEDEX.T4Definitions", Assembly.GetExecutingAssembly())
        ''' <summary>
        ''' Set only through the CurrentCulture setter. The shared constructor either sets it or
        ''' throws, so members that read .Name can rely on it once the type is initialised.
        ''' </summary>
        Private Shared moCurrentCulture As ResourceCulture = Nothing

        ''' <summary>
        ''' Keyed by each ResourceCulture's Name. PopulateSupportedCultures fills it once, and after
        ''' that it is only read.
        ''' </summary>
        Private Shared moCultures As ConcurrentDictionary(Of String, ResourceCulture) = New ConcurrentDictionary(Of String, ResourceCulture)

        ''' <summary>
        ''' Setting a name that isn't in moCultures is silently ignored, and the previous culture
        ''' stays active.
        ''' </summary>
        Public Shared Property CurrentCulture() As String
            Get
                Return moCurrentCulture.Name
            End Get
            Set(ByVal Value As String)
                If moCurrentCulture Is Nothing OrElse moCurrentCulture.Name <> Value Then
                    Dim newCulture As ResourceCulture = Nothing
                    If moCultures.TryGetValue(Value, newCulture) Then
                        ' Translations are loaded before the swap, so lookups that follow use the
                        ' new culture's data.
                        newCulture.LoadTranslations()
                        moCurrentCulture = newCulture
                        ' Only the calling thread's UI and formatting cultures change; other
                        ' threads keep theirs.
                        Thread.CurrentThread.CurrentUICulture = newCulture.CultureInfo
                        Thread.CurrentThread.CurrentCulture = newCulture.CultureInfo
                    End If
                End If
            End Set
        End Property

        Public Shared ReadOnly Property IsDefaultLanguage() As Boolean
            Get
                Return (moCurrentCulture.Name = DefaultLanguage)
            End Get
        End Property

        Public Shared ReadOnly Property IsTestLanguage() As Boolean
            Get
                Return (moCurrentCulture.Name = TestLanguage)
            End Get
        End Property

        ''' <summary>
        ''' The enum overloads pass the enum type as source and the member name from ToString as the
        ''' key. A value with no named member yields its number as the key.
        ''' </summary>
        Public Shared Function GetResourceEnumString(ByVal orderchange As OrderChange) As String
            Return GetResourceString(GetType(OrderChange), orderchange.ToString())
        End Function

        Public Shared Function GetResourceEnumString(ByVal orderlink As OrderLink) As String
            Return GetResourceString(GetType(OrderLink), orderlink.ToString())
        End Function

        Public Shared Function GetResourceEnumString(ByVal buysell As BuySell) As String
            Return GetResourceString(GetType(BuySell), buysell.ToString())
        End Function

        Public Shared Function GetResourceEnumString(ByVal orderstatus As OrderStatus) As String
            Return GetResourceString(GetType(OrderStatus), orderstatus.ToString())
        End Function

        Public Shared Function GetResourceEnumString(ByVal contracttype As ContractType) As String
            Return GetResourceString(GetType(ContractType), contracttype.ToString())
        End Function

        Public Shared Function GetResourceEnumString(ByVal mode As MarketMode) As String
            Return GetResourceString(GetType(MarketMode), mode.ToString())
        End Function

        Public Shared Function GetResourceEnumString(ByVal pricetype As PriceType) As String
            Return GetResourceString(GetType(PriceType), pricetype.ToString())
        End Function

        Public Shared Function GetResourceString(ByVal source As Type, ByVal resname As String, ByVal wildcards As Boolean, ByVal suppresswarning As Boolean) As String
            Return GetResourceString(source, resname, wildcards, suppresswarning, Nothing)
        End Function

        ''' <summary>
        ''' Core plain lookup. It returns "" for a blank name or any exception. Otherwise it returns
        ''' the found text; if that is blank, it returns alternatetext when that isn't empty, else
        ''' resname itself.
        ''' </summary>
        Public Shared Function GetResourceString(ByVal source As Type, ByVal resname As String, ByVal wildcards As Boolean, ByVal suppresswarning As Boolean, ByVal alternatetext As String) As String
            Dim res As String = ""
            Try
                ' Whitespace-only names return "" here, before alternatetext is considered.
                If Trim(resname) = "" Then
                    Return res
                End If

                If wildcards = True Then
                    ' Wildcard names go through WildCardTranslation, which calls back into this
                    ' method with wildcards False, so the recursion stops after one level.
                    Dim wrapper As New WildCardTranslation(source, resname)
                    res = wrapper.GetTranslation(suppresswarning)
                Else
                    res = moCurrentCulture.GetResourceString(source, resname)

                    ' A culture lookup that returns the key itself counts as a miss. The default
                    ' and test cultures skip this step, so only other languages fall back to the
                    ' escaped key in the embedded table and report the miss.
                    If (Not IsDefaultLanguage AndAlso Not IsTestLanguage AndAlso resname = res) Then
                        res = XMLUtil.Unescape(moResourceManager.GetString(XMLUtil.Escape(resname)))
                        ReportMissingResouce(source, resname, res)
                    End If
                End If

                ' Example: resname "Save" with no translation and alternatetext "Store" gives
                ' "Store"; with alternatetext Nothing it gives "Save".
                If String.IsNullOrWhiteSpace(res) Then
                    If Not String.IsNullOrEmpty(alternatetext) Then
                        Return alternatetext
                    Else
                        Return resname
                    End If
                Else
                    Return res
                End If
            Catch ex As Exception
                ' On failure this overload logs a warning and returns "". The formatted overload
                ' below returns resname instead.
                Trace.WriteLine(String.Format("ResourceManager::getResourceString: Error reading resource file '{0}', '{1}': {2}", source, resname, ex.ToString()), "Warning")

                Return ""
            End Try
        End Function

        Public Shared Function GetResourceString(ByVal source As Type, ByVal resname As String) As String
            Return GetResourceString(source, resname, False)
        End Function

        Public Shared Function GetResourceString(ByVal source As Type, ByVal resname As String, ByVal wildcards As Boolean) As String
            Return GetResourceString(source, resname, wildcards, False, Nothing)
        End Function

        Public Shared Function GetResourceString(ByVal source As Type, ByVal resname As String, ByVal alternatetext As String) As String
            Return GetResourceString(source, resname, False, False, alternatetext)
        End Function

        Public Shared Function GetResourceString(ByVal source As Type, ByVal resname As String, ByVal wildcards As Boolean, ByVal alternatetext As String) As String
            Return GetResourceString(source, resname, wildcards, False, alternatetext)
        End Function

        Public Shared Function GetResourceString(ByVal source As Type, ByVal resname As String, ByVal format As ResourceStringFormatType, ByVal wildcards As Boolean) As String
            Return GetResourceString(source, resname, format, wildcards, Nothing)
        End Function

        ''' <summary>
        ''' Flags are tested in order Parentheses, Ellipsis, Colon, and only the first match
        ''' applies. Parentheses holds both the Ellipsis and the Colon bits, so it must come first.
        ''' </summary>
        Public Shared Function GetResourceString(ByVal source As Type, ByVal resname As String, ByVal format As ResourceStringFormatType, ByVal wildcards As Boolean, ByVal alternatetext As String) As String
            Dim res As String = ""
            Dim postfix As String = ""
            Dim prefix As String = ""

            Try
                Select Case True
                    Case (format And ResourceStringFormatType.Parentheses) = ResourceStringFormatType.Parentheses
                        prefix = "("
                        postfix = ")"
                    Case (format And ResourceStringFormatType.Ellipsis) = ResourceStringFormatType.Ellipsis
                        postfix = "..."
                    Case (format And ResourceStringFormatType.Colon) = ResourceStringFormatType.Colon
                        postfix = ":"
                End Select

                ' This call goes through the (Type, String, Boolean, String) overload, so
                ' suppresswarning is always False on this path.
                res = GetResourceString(source, resname, wildcards, alternatetext)
                ' Doubling each & makes a control that reads & as a mnemonic marker show it
                ' literally: "Buy & Sell" becomes "Buy && Sell".
                If (format And ResourceStringFormatType.PreserveAmpersand) = ResourceStringFormatType.PreserveAmpersand Then res = Replace(res, "&", "&&")
                ' A blank result returns resname bare, without prefix or postfix. Otherwise format
                ' Colon with text "Price" gives "Price:".
                If Trim(res) = "" Then
                    Return resname
                Else
                    Return String.Format("{0}{1}{2}", prefix, res, postfix)
                End If
            Catch ex As Exception
                Trace.WriteLine(String.Format("ResourceManager::getResourceString: Error reading resource file '{0}', '{1}': {2}", source, resname, ex.ToString()), "Warning")
                ' Unlike the plain overload, an error here gives back resname rather than "".
                Return resname
            End Try
        End Function

        Public Shared Function GetResourceString(ByVal source As Type, ByVal resname As String, ByVal format As ResourceStringFormatType) As String
            Return GetResourceString(source, resname, format, False, Nothing)
        End Function

        ''' <summary>
        ''' Snapshot of one missing lookup: the culture, the source type name, the key and the
        ''' fallback value found.
        ''' </summary>
        Public Class MissingResource
            Public ReadOnly Culture As String
            Public ReadOnly Source As String
            Public ReadOnly ResName As String
            Public ReadOnly ResValue As String

            Public Sub New(ByVal psCulture As String, ByVal psSource As String, ByVal psResName As String, ByVal psResValue As String)
                Culture = psCulture
                Source = psSource
                ResName = psResName
                ResValue = psResValue
            End Sub

            ''' <summary>
            ''' Used by ReportMissingResouce. It takes the culture that is current at creation and
            ''' writes nested type names with "." instead of "+", so Outer+Inner becomes
            ''' Outer.Inner.
            ''' </summary>
            Friend Sub New(ByVal poSource As Type, ByVal psResName As String, ByVal psResValue As String)
                Culture = ResourceManager.CurrentCulture
                Source = poSource.ToString.Replace("+", ".")
                ResName = psResName
                ResValue = psResValue
            End Sub

            Public Function Key() As String
                Return String.Format("{0}.{1}.{2}", Culture, Source, ResName)
            End Function

            ''' <summary>
            ''' Builds the same key as the instance Key before any object exists, so duplicates can
            ''' be checked first. It reads CurrentCulture at call time.
            ''' </summary>
            Public Shared Function Key(ByVal poSource As Type, ByVal psResName As String) As String
                Return String.Format("{0}.{1}.{2}", ResourceManager.CurrentCulture, poSource.ToString.Replace("+", "."), psResName)
            End Function
        End Class

        ''' <summary>
        ''' Every miss recorded so far; it is used only to suppress duplicates.
        ''' </summary>
        Private Shared AllMissingResources As ConcurrentDictionary(Of String, MissingResource) = New ConcurrentDictionary(Of String, MissingResource)
        ''' <summary>
        ''' Holds the same entries as AllMissingResources but is public. Duplicates are checked
        ''' against AllMissingResources, so removing entries from here doesn't get them reported
        ''' again.
        ''' </summary>
        Public Shared NewMissingResources As ConcurrentDictionary(Of String, MissingResource) = New ConcurrentDictionary(Of String, MissingResource)

        ''' <summary>
        ''' Records a miss once per culture, source and key.
        ''' </summary>
        Private Shared Sub ReportMissingResouce(ByVal source As Type, ByVal resname As String, ByVal translation As String)
            ' A Nothing or blank fallback is stored as "". Because callers reject blank keys, an
            ' empty embedded value is still reported.
            If String.IsNullOrWhiteSpace(translation) Then translation = ""
            ' No report is made when the fallback equals the key, or equals it once its spaces are
            ' removed. For example, key "OrderStatus" with fallback "Order Status" is skipped.
            If resname = translation OrElse resname = translation.Replace(" ", "") Then Exit Sub
            If AllMissingResources.ContainsKey(MissingResource.Key(source, resname)) Then Exit Sub

            Dim lrMissing As New MissingResource(source, resname, translation)
            AllMissingResources.TryAdd(lrMissing.Key, lrMissing)
            NewMissingResources.TryAdd(lrMissing.Key, lrMissing)
        End Sub

        ''' <summary>
        ''' Handles keys that carry bracketed values. The values are taken out, the remaining text
        ''' with "[]" markers is translated, and the values are written back into the translation in
        ''' their original order.
        ''' </summary>
        Private Class WildCardTranslation
            Public Sub New(ByVal source As Type, ByVal pstrWildCardResName As String)
                mstrWildCardResName = pstrWildCardResName
                moSource = source
            End Sub

            Public ReadOnly Property WildCardResName() As String
                Get
                    Return mstrWildCardResName
                End Get
            End Property

            Public Function GetTranslation(Optional ByVal suppresswarning As Boolean = False) As String
                Dim strRet As String = ""

                Try
                    Dim listValues As ArrayList
                    Dim bKeyword As Boolean
                    Dim astrTranslation() As String
                    Dim strTemp As String
                    Dim strKeyword As String
                    Dim strKey As String

                    bKeyword = False
                    strKeyword = ""
                    strTemp = ""
                    listValues = New ArrayList
                    ' Single pass over the characters. Text inside [ ... ] is collected in
                    ' strKeyword; when ] closes it, the inner text goes to listValues and "[]"
                    ' goes into strTemp. Example: "Order [42] filled" gives the key "Order []
                    ' filled" and the value "42".
                    For Each c As Char In mstrWildCardResName
                        If CStr(c) = "[" Then
                            ' A second [ before a ] turns the bracket text gathered so far into
                            ' plain text and starts a new bracket. So "a [b [c] d" becomes the key
                            ' "a [b [] d" with the value "c".
                            If bKeyword Then
                                strTemp &= strKeyword
                                strKeyword = ""
                            Else
                                bKeyword = True
                            End If
                        End If
                        If bKeyword Then
                            strKeyword &= CStr(c)
                        Else : strTemp &= CStr(c)
                        End If

                        If CStr(c) = "]" Then
                            If bKeyword Then
                                bKeyword = False
                                ' Mid drops the surrounding brackets, so "[]" yields an empty
                                ' value.
                                strKey = Mid(strKeyword, 2, strKeyword.Length - 2)
                                If IsNumeric(strKey) Then
                                    listValues.Add(strKey)
                                Else
                                    listValues.Add(strKey)
                                End If
                                strTemp &= "[]"
                                strKeyword = ""
                            End If
                        End If
                    Next

                    ' An unclosed [ and everything after it are kept as plain text.
                    If strKeyword <> "" Then
                        strTemp &= strKeyword
                        strKeyword = ""
                    End If

                    strRet = GetResourceString(moSource, strTemp, False, suppresswarning)
                    astrTranslation = Split(strRet, "[]")

                    ' Values are put back only when the translation holds exactly as many "[]"
                    ' markers as there were values. Otherwise the translation is returned with its
                    ' markers as they stand.
                    If listValues.Count > 0 AndAlso astrTranslation.Length - 1 = listValues.Count Then
                        Dim strFormat As String, i As Integer

                        strFormat = ""
                        ' Each marker becomes "[{i}]", so values keep their brackets. Example:
                        ' "Filled order []" splits into 2 parts and becomes "Filled order [{0}]",
                        ' which gives "Filled order [42]".
                        For i = 0 To astrTranslation.Length - 1
                            If i = astrTranslation.Length - 1 Then
                                strFormat &= astrTranslation(i)
                            Else : strFormat &= astrTranslation(i) & "[{" & CStr(i) & "}]"
                            End If
                        Next
                        Dim objArray(0 To listValues.Count - 1) As String

                        listValues.CopyTo(objArray)
                        ' A literal { or } in the translated text makes String.Format throw, and
                        ' the catch then returns the untranslated wildcard name.
                        Return String.Format(strFormat, objArray)
                    End If

                    Return strRet
                Catch ex As Exception
                    strRet = mstrWildCardResName
                    Trace.WriteLine("WildCardTranslation::Translate Error: " & ex.ToString, "Warning")
                End Try

                Return strRet
            End Function

            Private mstrWildCardResName As String = ""
            Private moSource As Type
        End Class

        ''' <summary>
        ''' Language names come from languages.xml beside the application, else from the web list,
        ''' else nothing, and en-US is always added. Only names that exactly match a culture Name
        ''' the runtime lists (case-sensitive) get a ResourceCulture.
        ''' </summary>
        Private Shared Sub PopulateSupportedCultures()
            Try
                ' Populate the list of supported cultures.

                Dim setCultures As Dictionary(Of String, String) = GetLanguagesFromFile()

                ' GetLanguagesFromFile returns Nothing for a missing, unreadable or empty file, so
                ' any of those cases moves on to the web list.
                If setCultures Is Nothing Then setCultures = GetLanguagesFromWeb()
                If setCultures Is Nothing Then setCultures = New Dictionary(Of String, String)()

                If Not setCultures.ContainsKey(DefaultLanguage) Then
                    setCultures.Add(DefaultLanguage, DefaultLanguage)
                End If

                Dim cultureInfos() As CultureInfo = CultureInfo.GetCultures(CultureTypes.InstalledWin32Cultures)
                ' Some runtimes list no installed Win32 cultures; every known culture is used then.
                If cultureInfos.Length = 0 Then cultureInfos = CultureInfo.GetCultures(CultureTypes.AllCultures)

                For Each item As CultureInfo In cultureInfos
                    If setCultures.ContainsKey(item.Name) Then
                        Trace.WriteLine("ResourceManager::PopulateSupportedCultures Adding culture: " & item.Name)

                        Dim rescul As ResourceCulture = Nothing
                        Select Case item.Name
                            Case DefaultLanguage
                                ' en-US gets a DefaultCulture. When IsAlpha is true, a TestCulture
                                ' built from the same CultureInfo is also added under its own
                                ' name, "Test".
                                rescul = New DefaultCulture(item)
                                moCultures.TryAdd(rescul.Name, rescul)

                                If IsAlpha() Then
                                    rescul = New TestCulture(item)
                                    moCultures.TryAdd(rescul.Name, rescul)
                                End If

                            Case Else
                                rescul = New ResourceCulture(item)
                                moCultures.TryAdd(rescul.Name, rescul)
                        End Select
                    End If
                Next
            Catch ex As Exception
                ' Exceptions are only logged. Cultures added before the error stay, and the shared
                ' constructor then decides whether a default can still be chosen.
                Trace.WriteLine("ResourceManager::PopulateSupportedCultures Error: " & ex.ToString(), "Error")
            End Try
        End Sub

        ''' <summary>
        ''' Returns one CultureItem per loaded culture, in the dictionary's enumeration order, which
        ''' is not sorted.
        ''' </summary>
        Public Shared Function GetSupportedCultures() As Object()
            Dim lstReturn As ArrayList = New ArrayList

            For Each rescul As ResourceCulture In moCultures.Values()
                lstReturn.Add(New CultureItem(rescul.Name, rescul.DisplayName))
            Next rescul

            Return lstReturn.ToArray()
        End Function

        ''' <summary>
        ''' Runs once before the class is first used. It chooses the current UI culture if that was
        ''' loaded, else en-US. If neither exists, type initialisation fails and the class can't be
        ''' used.
        ''' </summary>
        Shared Sub New()
            PopulateSupportedCultures()

            Dim oCultureInfo As CultureInfo = CultureInfo.CurrentUICulture
            Dim defaultculture As ResourceCulture = Nothing

            moCultures.TryGetValue(oCultureInfo.Name, defaultculture)
            If defaultculture Is Nothing Then moCultures.TryGetValue(DefaultLanguage, defaultculture)
            If defaultculture Is Nothing Then Throw New Exception("Unable to select a default language!")

            ' Going through the setter loads translations and sets the thread cultures, just as
            ' any later switch does.
            CurrentCulture = defaultculture.Name
        End Sub

        ''' <summary>
        ''' Only an appSettings "Beta" value of "alpha", in any letter case, returns True. A missing
        ''' key or any other value gives False.
        ''' </summary>
        Public Shared Function IsAlpha() As Boolean
            Dim strAppSetting As String = ConfigurationManager.AppSettings("Beta")

            Select Case UCase(strAppSetting)
                Case ""
                    Return False
                Case "ALPHA"
                    Return True
                Case Else
                    ' Unknown, default false
                    Return False
            End Select
        End Function

#Region "Language Files"

        ''' <summary>
        ''' Strips a trailing backslash and a trailing "bin" from the base directory, then appends
        ''' the lang folder. Both "C:\App\bin\" and "C:\App\" give "C:\App\lang\".
        ''' </summary>
        Private Shared Function LanguagePath() As String
            Dim psLangPath As String = System.AppDomain.CurrentDomain.BaseDirectory

            If Right(psLangPath, 1) = "\" Then
                psLangPath = Left(psLangPath, Len(psLangPath) - 1)
            End If

            If UCase(Right(psLangPath, 3)) = "BIN" Then
                psLangPath = Left(psLangPath, Len(psLangPath) - 3)
            End If

            If Right(psLangPath, 1) = "\" Then
                psLangPath = Left(psLangPath, Len(psLangPath) - 1)
            End If

            Return psLangPath & "\lang\"
        End Function

        ''' <summary>
        ''' Reads the Language attribute, with an empty default, from each child of the root. A
        ''' duplicate value makes Dictionary.Add throw; the catch logs it and returns Nothing, so
        ''' the web list is tried instead.
        ''' </summary>
        Private Shared Function GetLanguagesFromFile() As Dictionary(Of String, String)
            Try
                Dim strFileName As String = String.Format("{0}languages.xml", LanguagePath())

                If IO.File.Exists(strFileName) Then
                    Dim poXMLDoc As New Xml.XmlDocument
                    Dim strLanguage As String

                    poXMLDoc.Load(strFileName)

                    Dim dictRet As New Dictionary(Of String, String)

                    ' Reads the Language attribute of each child of the document element.
                    For Each oDefinitionNode As XmlNode In poXMLDoc.DocumentElement.ChildNodes
                        strLanguage = XMLUtil.GetAttribute(oDefinitionNode, "Language", "")
                        If Not String.IsNullOrWhiteSpace(strLanguage) Then
                            dictRet.Add(strLanguage, strLanguage)
                        End If
                    Next

                    If dictRet.Count > 0 Then
                        Return dictRet
                    End If
                End If
            Catch ex As Exception
                Trace.WriteLine(String.Format("ResourceManager::GetLanguagesFromFile [{0}] Error: {1}", LanguagePath(), ex.ToString()))
            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' Reads the downloaded stream the same way as the file version. It returns Nothing when
        ''' there is no data, no language or any error, including a duplicate language.
        ''' </summary>
        Private Shared Function GetLanguagesFromWeb() As Dictionary(Of String, String)
            Dim strFileName As String = String.Format("{0}Languages.xml", WebURL)

            Try
                Dim poStream As IO.MemoryStream = GetWebServerData(strFileName)
                If poStream IsNot Nothing Then
                    Dim poXMLDoc As New Xml.XmlDocument
                    Dim strLanguage As String

                    ' With no resolver, references inside the downloaded document aren't fetched
                    ' while it loads.
                    poXMLDoc.XmlResolver = Nothing
                    poXMLDoc.Load(poStream)

                    Dim dictRet As New Dictionary(Of String, String)

                    For Each oDefinitionNode As XmlNode In poXMLDoc.DocumentElement.ChildNodes
                        strLanguage = XMLUtil.GetAttribute(oDefinitionNode, "Language", "")
                        If Not String.IsNullOrEmpty(strLanguage) Then
                            dictRet.Add(strLanguage, strLanguage)
                        End If
                    Next

                    If dictRet.Count > 0 Then
                        Return dictRet
                    End If
                End If
            Catch ex As Exception
                Trace.WriteLine(String.Format("ResourceManager::LoadLanguageFromWeb [{0}] Error: {1}", strFileName, ex.ToString()))
            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' Loads lang\&lt;name&gt;.xml for one culture. It logs and returns Nothing if the file is
        ''' missing or malformed.
        ''' </summary>
        Friend Shared Function LoadLanguageFromFile(ByVal psName As String) As Xml.XmlDocument
            Dim strFileName As String = String.Format("{0}{1}.xml", LanguagePath(), psName)

            Try
                Dim poXMLDoc As New Xml.XmlDocument

                poXMLDoc.Load(strFileName)
                Return poXMLDoc
            Catch ex As Exception
                Trace.WriteLine(String.Format("ResourceManager::LoadLanguageFromFile [{0}] Error: {1}", strFileName, ex.ToString()))
            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' Downloads &lt;name&gt;.xml from WebURL. It logs and returns Nothing on failure.
        ''' </summary>
        Friend Shared Function LoadLanguageFromWeb(ByVal psName As String) As Xml.XmlDocument
            Dim strFileName As String = String.Format("{0}{1}.xml", WebURL, psName)

            Try
                Dim poStream As IO.MemoryStream = GetWebServerData(strFileName)
                If poStream IsNot Nothing Then
                    Dim poXMLDoc As New Xml.XmlDocument

                    poXMLDoc.XmlResolver = Nothing
                    poXMLDoc.Load(poStream)
                    Return poXMLDoc
                End If
            Catch ex As Exception
                Trace.WriteLine(String.Format("ResourceManager::LoadLanguageFromWeb [{0}] Error: {1}", strFileName, ex.ToString()))
            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' Reads a whole response into memory and returns it rewound to the start.
        ''' </summary>
        Private Shared Function GetWebServerData(ByVal psURL As String) As IO.MemoryStream
            Dim res As IO.MemoryStream = Nothing
            Dim oReceiveStream As IO.Stream = Nothing
            Dim oResponse As WebResponse = Nothing

            Try
                If psURL.Contains("?") Then
                    psURL &= "&"
                Else
                    psURL &= "?"
                End If

                ' The current tick count is added as a dt parameter, so every request URL differs
                ' and a cache can't return an older copy. "&" or "?" is chosen so an existing
                ' query string stays valid.
                psURL &= String.Format("dt={0}", Now.Ticks)
                Trace.WriteLine("ResourceManager::GetWebServerData URL: [" & psURL & "]")

                Dim oCXReq As WebRequest = WebRequest.Create(psURL)
                ' Timeout is in milliseconds, so this is 10 seconds.
                oCXReq.Timeout = 10000
                oResponse = oCXReq.GetResponse()

                oReceiveStream = oResponse.GetResponseStream()
                Dim iBufferSize As Integer = 10240
                ' The array has 10241 elements because VB array bounds are inclusive; Read fills
                ' at most 10240 of them.
                Dim iBuffer(iBufferSize) As Byte
                Dim iBytesSend As Integer

                res = New IO.MemoryStream()

                ' Copies until Read returns 0 at the end of the response.
                Do
                    iBytesSend = oReceiveStream.Read(iBuffer, 0, iBufferSize)
                    If iBytesSend <= 0 Then Exit Do

                    res.Write(iBuffer, 0, iBytesSend)
                Loop

                Trace.WriteLine(String.Format("ResourceManager::GetWebServerData Read [{0}], url: {1}", res.Length, psURL))
                ' The writes left the position at the end, where XmlDocument.Load would find
                ' nothing, so the stream must be rewound.
                res.Seek(0, IO.SeekOrigin.Begin)

                Return res
            Catch ex As Exception
                Trace.WriteLine("ResourceManager::GetWebServerData [" & psURL & "] Error: " & ex.ToString())
            Finally
                ' The stream and response are closed on both success and failure. Errors while
                ' closing are swallowed so they can't replace the result or the original error.
                If oReceiveStream IsNot Nothing Then
                    Try
                        oReceiveStream.Close()
                    Catch ex As Exception
                        'allow squelch since we are already cleaning up
                    End Try
                End If

                If oResponse IsNot Nothing Then
                    Try
                        oResponse.Close()
                    Catch ex As Exception
                        'allow squelch
                    End Try
                End If
            End Try

            Return res
        End Function

#End Region
    End Class
End Namespace
