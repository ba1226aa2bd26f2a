Imports System.Xml

''' <summary>
''' A list of servers read from XML. Each child element of the section is one server, and its
''' attributes are that server's settings, for example
''' &lt;Server Description="Main" Type="SSLConnection" HostAddress="host:port" Timer="1000" MaxPendingHeartbeats="-1" /&gt;.
''' </summary>
Public Class ConnectionSvrConfiguration
    Inherits ReadOnlyCollectionBase

#Region " Server "
    ''' <summary>
    ''' One server's settings by key (Type, HostAddress, Timer, MaxPendingHeartbeats, Log*). It is
    ''' handed to Connection.CreateConnection in the same way as a plain Hashtable.
    ''' </summary>
    Public Class ConnectionServer
        Inherits Hashtable

        Public Sub New()
        End Sub

        Public Sub New(ByVal poConfig As IDictionary)
            MyBase.New(poConfig)
        End Sub

        Public ReadOnly Property Description() As String
            Get
                Return CStr(Me("Description"))
            End Get
        End Property
    End Class
#End Region

#Region " Construction "
    Public Sub New(ByVal poSection As XmlNode)
        For Each loNode As XmlNode In poSection.ChildNodes
            If loNode.NodeType = XmlNodeType.Element Then
                Dim loServer As New ConnectionServer
                For Each loAttr As XmlAttribute In loNode.Attributes
                    loServer(loAttr.Name) = loAttr.Value
                Next
                InnerList.Add(loServer)
            End If
        Next
    End Sub
#End Region

#Region " Properties "
    Default Public ReadOnly Property Item(ByVal piIndex As Integer) As ConnectionServer
        Get
            Return CType(InnerList(piIndex), ConnectionServer)
        End Get
    End Property
#End Region
End Class
