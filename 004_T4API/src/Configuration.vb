' Turns a configuration XML section into an APIConfiguration. The section handler hands the raw
' node to the APIConfiguration constructor, which reads everything once into fields exposed
' through read-only properties. The two server lists are built by the shared ReadServers helper,
' the NewVersion attributes go into a Hashtable, and the section's own URL and ServerDate
' attributes are read last.
Imports System.Configuration
Imports System.Xml
Imports System.Collections.Generic
Imports T4.Connections

Public Class APIConfigurationSectionHandler
    Implements IConfigurationSectionHandler

#Region " Implements IConfigurationSectionHandler "

    Public Function Create(ByVal parent As Object, ByVal configContext As Object, _
     ByVal section As System.Xml.XmlNode) As Object _
     Implements System.Configuration.IConfigurationSectionHandler.Create

        Return New APIConfiguration(section)

    End Function

#End Region
End Class

Public Class APIConfiguration
    Private moConnections As ConnectionSvrConfiguration
    Private moChartDataConnections As ConnectionSvrConfiguration
    Private moNewVersion As IDictionary
    Private msURL As String
    Private mdServerDate As Date

    ''' <summary>
    ''' Reads the server list:
    ''' &lt;T4API URL="firm web URL" ServerDate="2026-12-14T00:00:00"&gt;
    '''   &lt;Connections&gt;&lt;Server Description="..." Type="SocketConnection" HostAddress="host:port" Timer="1000" /&gt;&lt;/Connections&gt;
    '''   &lt;ChartDataConnections&gt;&lt;Server ... /&gt;&lt;/ChartDataConnections&gt;
    '''   &lt;NewVersion Version="1.0.0" MinVersion="" URL="" UpgradeURL="" /&gt;
    ''' &lt;/T4API&gt;
    ''' Every attribute of a Server becomes a setting of its connection.
    ''' </summary>
    Public Sub New(ByVal section As XmlNode)
        ' Both lists go through ReadServers, so a missing Connections or ChartDataConnections
        ' child still yields a list, built from an empty element.
        moConnections = ReadServers(section, "Connections")
        moChartDataConnections = ReadServers(section, "ChartDataConnections")

        moNewVersion = New Hashtable
        Dim loVersion As XmlNode = section.SelectSingleNode("NewVersion")
        ' All four keys are always written, so lookups by these names find an entry; a missing
        ' attribute stores the empty-string default passed here.
        For Each lsName As String In New String() {"Version", "MinVersion", "URL", "UpgradeURL"}
            moNewVersion(lsName) = XMLUtil.GetAttribute(loVersion, lsName, "")
        Next

        msURL = XMLUtil.GetAttribute(section, "URL", "")
        Dim lsDate As String = XMLUtil.GetAttribute(section, "ServerDate", "")
        ' ServerDate keeps the default Date value when the attribute is absent or empty; a value
        ' XmlConvert cannot parse throws a FormatException out of the constructor. The resulting
        ' Date has Kind Unspecified.
        If lsDate <> "" Then mdServerDate = XmlConvert.ToDateTime(lsDate, XmlDateTimeSerializationMode.Unspecified)
    End Sub

    ''' <summary>
    ''' The servers of the named child section; an empty list when the section is absent.
    ''' </summary>
    Private Shared Function ReadServers(ByVal poSection As XmlNode, ByVal psName As String) As ConnectionSvrConfiguration
        Dim loNode As XmlNode = poSection.SelectSingleNode(psName)
        ' CreateElement only makes a detached node owned by the same document; it is never
        ' inserted, so the loaded XML is not changed.
        If loNode Is Nothing Then loNode = poSection.OwnerDocument.CreateElement(psName)
        Return New ConnectionSvrConfiguration(loNode)
    End Function


    ''' <summary>
    ''' Keyed by Version, MinVersion, URL and UpgradeURL, each a string.
    ''' </summary>
    Public ReadOnly Property NewVerion() As IDictionary
        Get
            Return moNewVersion
        End Get
    End Property

    Public ReadOnly Property Connections() As ConnectionSvrConfiguration
        Get
            Return moConnections
        End Get
    End Property

    Public ReadOnly Property ChartDataConnections() As ConnectionSvrConfiguration
        Get
            Return moChartDataConnections
        End Get
    End Property

    Public ReadOnly Property URL() As String
        Get
            Return msURL
        End Get
    End Property

    Public ReadOnly Property ServerDate() As Date
        Get
            Return mdServerDate
        End Get
    End Property

End Class
