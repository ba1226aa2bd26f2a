Imports System.Globalization
Imports System.Xml

Namespace DALLEDEX
    ''' <summary>
    ''' One language the translator offers. Its translations come from the language file
    ''' "lang\&lt;Name&gt;.xml" (or the same file from the web host), loaded on first selection:
    ''' &lt;Resources&gt;&lt;Resource Source="T4.API.frmLogin" ResName="Login" ResValue="Anmelden" /&gt;&lt;/Resources&gt;
    ''' </summary>
    Friend Class ResourceCulture
        Private ReadOnly moCultureInfo As CultureInfo
        Private moTranslations As Dictionary(Of String, String) = Nothing
        Private ReadOnly moSync As New Object

        Public Sub New(ByVal poCultureInfo As CultureInfo)
            moCultureInfo = poCultureInfo
        End Sub

        Public ReadOnly Property CultureInfo As CultureInfo
            Get
                Return moCultureInfo
            End Get
        End Property

        Public Overridable ReadOnly Property Name As String
            Get
                Return moCultureInfo.Name
            End Get
        End Property

        Public Overridable ReadOnly Property DisplayName As String
            Get
                Return moCultureInfo.NativeName
            End Get
        End Property

        ''' <summary>
        ''' Loads the language file once; later calls keep what was loaded.
        ''' </summary>
        Public Overridable Sub LoadTranslations()
            SyncLock moSync
                If moTranslations IsNot Nothing Then Return

                Dim loTranslations As New Dictionary(Of String, String)
                Dim loXMLDoc As XmlDocument = ResourceManager.LoadLanguageFromFile(Name)
                If loXMLDoc Is Nothing Then loXMLDoc = ResourceManager.LoadLanguageFromWeb(Name)

                If loXMLDoc IsNot Nothing AndAlso loXMLDoc.DocumentElement IsNot Nothing Then
                    For Each loNode As XmlNode In loXMLDoc.DocumentElement.ChildNodes
                        If loNode.NodeType = XmlNodeType.Element Then
                            loTranslations(Key(XMLUtil.GetAttribute(loNode, "Source", ""), XMLUtil.GetAttribute(loNode, "ResName", ""))) = XMLUtil.GetAttribute(loNode, "ResValue", "")
                        End If
                    Next
                End If

                moTranslations = loTranslations
            End SyncLock
        End Sub

        ''' <summary>
        ''' Returns the translation, or the key itself when there is none.
        ''' </summary>
        Public Overridable Function GetResourceString(ByVal source As System.Type, ByVal resname As String) As String
            Dim lsValue As String = Nothing

            If moTranslations Is Nothing Then LoadTranslations()
            If moTranslations.TryGetValue(Key(source.ToString.Replace("+", "."), resname), lsValue) AndAlso lsValue <> "" Then
                Return lsValue
            End If

            Return resname
        End Function

        Private Shared Function Key(ByVal psSource As String, ByVal psResName As String) As String
            Return String.Format("{0}.{1}", psSource, psResName)
        End Function
    End Class

    ''' <summary>
    ''' The language the program's own strings are written in: every key is its own text.
    ''' </summary>
    Friend Class DefaultCulture
        Inherits ResourceCulture

        Public Sub New(ByVal poCultureInfo As CultureInfo)
            MyBase.New(poCultureInfo)
        End Sub

        Public Overrides Sub LoadTranslations()
            ' No translations
        End Sub

        Public Overrides Function GetResourceString(ByVal source As System.Type, ByVal resname As String) As String
            Return resname
        End Function
    End Class

    ''' <summary>
    ''' A language as listed to the user; shows its display name.
    ''' </summary>
    Public Class CultureItem
        Public ReadOnly Name As String
        Public ReadOnly DisplayName As String

        Public Sub New(ByVal psName As String, ByVal psDisplayName As String)
            Name = psName
            DisplayName = psDisplayName
        End Sub

        Public Overrides Function ToString() As String
            Return DisplayName
        End Function
    End Class
End Namespace
