Imports SOLTAVIK.Registry

''' <summary>
''' Retrieve Cache configuration from registry and store it in static readonly variables
''' </summary>
Public Class CacheConfig

    ''' <summary>
    ''' Is Cache on or off?
    ''' </summary>
    Public Shared ReadOnly Property IsCacheEnabled() As Boolean
        Get
            ' Read on every access. CBool turns "0" into False and any other number into True;
            ' other text that is not True or False throws.
            If CBool(RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "CacheEnabled", "0")) Then
                Return True
            End If
            Return False
        End Get
    End Property
End Class
