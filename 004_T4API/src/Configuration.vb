Imports System.Configuration
Imports System.Xml
Imports System.Collections.Generic
Imports T4.Connections

Public Class APIConfigurationSectionHandler
    Implements IConfigurationSectionHandler

#Region " Implements IConfigurationSectionHandler "

    ''' <summary>
    ''' parent and configContext are ignored, so each call builds its settings from this one section
    ''' node and merges nothing from parent configuration files.
    ''' </summary>
    Public Function Create(ByVal parent As Object, ByVal configContext As Object, _
     ByVal section As System.Xml.XmlNode) As Object _
     Implements System.Configuration.IConfigurationSectionHandler.Create

        Return New APIConfiguration(section)

    End Function

#End Region
End Class

''' <summary>
''' Read-only settings for connection servers, chart data servers, a URL and a server date. Nothing
''' here sets them after construction.
''' </summary>
Public Class APIConfiguration
    Private moConnections As ConnectionSvrConfiguration
    Private moChartDataConnections As ConnectionSvrConfiguration
    Private moNewVersion As IDictionary
    Private msURL As String
    Private mdServerDate As Date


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
