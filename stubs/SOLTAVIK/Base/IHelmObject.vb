' Stand-in for Helm's base assembly (SOLTAVIK.Base): what a HelmObjectList holds.
Namespace SOLTAVIK.Base

    Public Interface IHelmObject
        ''' <summary>Names the object in a list.</summary>
        ReadOnly Property Key() As String
        ''' <summary>Whether the object was deleted, so that Clean drops it.</summary>
        ReadOnly Property IsDeleted() As Boolean
    End Interface

End Namespace
