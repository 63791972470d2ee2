' Stand-in for Helm's base assembly (SOLTAVIK.Base): the tags (name and text) that templates are filled from.
Imports System.Collections.Generic

Namespace SOLTAVIK.Base

    ''' <summary>A tag and its text.</summary>
    Public Class TagTextValue

        Private ReadOnly _tag As String
        Private ReadOnly _value As String

        Public Sub New(ByVal Tag As String, ByVal Value As String)
            _tag = Tag
            _value = Value
        End Sub

        Public ReadOnly Property Tag() As String
            Get
                Return _tag
            End Get
        End Property

        Public ReadOnly Property Value() As String
            Get
                Return _value
            End Get
        End Property

    End Class

    ''' <summary>Tags in the order they were added.</summary>
    Public Class TagTextValueCollection
        Inherits List(Of TagTextValue)
    End Class

End Namespace
