' Derives from HelmObjectBase, overrides Key with a constant, and has a Serialize method that
' returns a newly created XmlDocument with no content.
Option Explicit On 

Imports System.Xml

Public Class Serializer
    Inherits SOLTAVIK.Base.HelmObjectBase

    Private _xmlDoc As Xml.XmlDocument

    Public Overrides ReadOnly Property Key() As String
        Get
            Return ""
        End Get
    End Property

    Public Function Serialize() As XmlDocument
        Return New XmlDocument
    End Function

End Class
