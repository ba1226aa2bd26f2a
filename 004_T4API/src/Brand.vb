''' <summary>
''' Holds one brand name that starts unset; SetBrandName, callable only inside the assembly, sets it
''' and marks Loaded true even when the value is Nothing.
''' </summary>
Public Class Brand
    Private msBrandName As String
    Private mbLoaded As Boolean = False

    Public ReadOnly Property Loaded() As Boolean
        Get
            Return mbLoaded
        End Get
    End Property

    Public ReadOnly Property BrandName() As String
        Get
            Return msBrandName
        End Get
    End Property

    Friend Sub SetBrandName(ByVal value As String)
        mbLoaded = True
        msBrandName = value
    End Sub
End Class
