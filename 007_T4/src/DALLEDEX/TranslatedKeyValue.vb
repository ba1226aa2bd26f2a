' Pairs an integer with a resource key and the type it is looked up under. The key is translated
' on each read through ResourceManager, so the text follows a culture change without rebuilding
' the object.
Imports System.Resources

Namespace DALLEDEX
    Public Class TranslatedKeyValue
        Public Sub New(ByVal pstrKey As String, ByVal piValue As Integer, ByVal poSource As Type)
            msKey = pstrKey
            miValue = piValue
            moSource = poSource
        End Sub

        Public ReadOnly Property Value() As Integer
            Get
                Return miValue
            End Get
        End Property

        Public ReadOnly Property Key() As String
            Get
                Return msKey
            End Get
        End Property

        Public ReadOnly Property TranslatedKey() As String
            Get
                Return ResourceManager.GetResourceString(moSource, msKey)
            End Get
        End Property

        ''' <summary>
        ''' Returns the translated key, so lists that show items by ToString display the
        ''' translation.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return ResourceManager.GetResourceString(moSource, msKey)
        End Function

        Private msKey As String
        Private miValue As Integer
        Private moSource As Type
    End Class
End Namespace
