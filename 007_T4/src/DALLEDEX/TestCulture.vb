' A culture named "Test" that loads no translations and answers every lookup with the marker
' "<r>", so every string fetched through it reads the same.
Imports System.Globalization

Namespace DALLEDEX
    Friend Class TestCulture
        Inherits ResourceCulture

        Public Overrides ReadOnly Property Name As String
            Get
                Return "Test"
            End Get
        End Property

        Public Overrides ReadOnly Property DisplayName As String
            Get
                Return "(Test)"
            End Get
        End Property

        Public Sub New(ByVal poCultureInfo As CultureInfo)
            MyBase.New(poCultureInfo)
        End Sub

        Public Overrides Sub LoadTranslations()
            ' No translations
        End Sub

        ''' <summary>
        ''' Ignores both arguments. ResourceManager skips its embedded fallback while this culture
        ''' is current.
        ''' </summary>
        Public Overrides Function GetResourceString(ByVal source As System.Type, ByVal resname As String) As String
            Return "<r>"
        End Function
    End Class
End Namespace
