' Holds Provider objects in a HelmObjectList and adds typed access by index and lookup by provider
' GUID.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics

#Region "ProviderCollection"
Public NotInheritable Class ProviderCollection
    Inherits HelmObjectList(Of Provider)


    Private Const ClassName As String = "ProviderCollection"


    Public Sub New()
        MyBase.New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub


    ''' <summary>
    ''' Shadows the base indexer only to return a Provider.
    ''' </summary>
    Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) As Provider
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Scans in list order and returns the first provider with an equal GUID, or Nothing when none
    ''' match.
    ''' </summary>
    Public Overloads ReadOnly Property Entry(ByVal ProviderGuid As Guid) As Provider
        Get
            Dim FoundProvider As Provider = Nothing

            For Each loop_provider As Provider In Me
                If loop_provider.ProviderGuid.CompareTo(ProviderGuid) = 0 Then
                    FoundProvider = loop_provider
                    Exit For
                End If

            Next

            Return FoundProvider
        End Get
    End Property

    ''' <summary>
    ''' Passes the GUID as a string, the same format Provider.Key uses, to the base lookup that
    ''' fills ProviderRef.
    ''' </summary>
    Public Overloads Function Contains(ByVal ProviderGuid As Guid, ByRef ProviderRef As Provider) As Boolean
        Return MyBase.Contains(ProviderGuid.ToString(), ProviderRef)
    End Function

End Class
#End Region
