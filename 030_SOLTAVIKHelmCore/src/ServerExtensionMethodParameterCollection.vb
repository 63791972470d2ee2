' Caches server extension method parameters, each identified by extension guid, version, server
' id, provider method id and parameter id. Entry looks an item up through Contains. On a miss it
' asks ServerExtensionMethodParameterEngine.GetParameter for the item and keeps the result in the
' list. Errors are logged and not raised, so callers must handle a Nothing result.
Imports SOLTAVIK.Base

Public NotInheritable Class ServerExtensionMethodParameterCollection
    Inherits HelmObjectList(Of ServerExtensionMethodParameter)


#Region " Standard Stuff " ' -----------------------------------------------------------------------------

    Private Const ClassName As String = "ServerExtensionMethodParameterCollection"

    ' ---------------------------------------------------------------------------------------------

    Friend Sub New()
        MyBase.New()
        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", _
                              "Creating a new object instance.")
    End Sub


#End Region


#Region " Index Property "


    ''' <summary>
    ''' Positional access that simply passes the index to the base list.
    ''' </summary>
    Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) As ServerExtensionMethodParameter
        Get
            Return MyBase.Item(Index)
        End Get
    End Property


    Public Shadows ReadOnly Property Entry(ByVal ExtensionGuid As Guid, ByVal Version As String, ByVal ServerId As Integer, ByVal ProviderMethodId As Integer, ByVal ParameterId As Integer) As ServerExtensionMethodParameter
        Get
            ' Filled by the ByRef argument of Contains or of GetParameter, and left Nothing if
            ' neither supplies an item.
            Dim ServerExtensionMethodParameter As ServerExtensionMethodParameter = Nothing
            Dim Response As Response.Result = Nothing

            Try
                If Not Me.Contains(ExtensionGuid, Version, ServerId, ProviderMethodId, ParameterId, ServerExtensionMethodParameter) Then
                    Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", _
                                String.Format("Server Extension Method Parameter (Guid: {0}, Version: {1}, ServerId: {2}, ProviderMethodId: {3}, ParameterId: {4}) is not in the collection. " _
                                              & "Attempting to retrieve the Server Extension Method Parameter from the database.", _
                                               ExtensionGuid.ToString, Version, ServerId, ProviderMethodId, ParameterId))
                    Response = ServerExtensionMethodParameterEngine.GetParameter(ExtensionGuid, Version, ServerId, ProviderMethodId, ParameterId, ServerExtensionMethodParameter)
                    ' The item is added only when the status is 0 and an object came back. A
                    ' failed lookup leaves nothing cached, so the next call queries the database
                    ' again.
                    If (Response.Status = 0) AndAlso (Not ServerExtensionMethodParameter Is Nothing) Then Me.Add(ServerExtensionMethodParameter)
                End If

            Catch ex As Exception
                ' The exception is swallowed, and the property returns whatever the variable holds
                ' at this point.
                Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", _
                          String.Format("The exception {0} occurred while attempting to retrieve a Server Extension Method Parameter.", ex.Message))
            End Try

            Return ServerExtensionMethodParameter

        End Get
    End Property


#End Region


#Region " Contains Method "


    Public Shadows Function Contains(ByVal ExtensionGuid As Guid, ByVal Version As String, ByVal ServerId As Integer, ByVal ProviderMethodId As Integer, ByVal ParameterId As Integer, ByRef ServerExtensionMethodParameterRef As ServerExtensionMethodParameter) As Boolean
        ' Joins the five parts with "|" into one key, with the guid uppercased. For example,
        ' version "1.0", server 3, method 7 and parameter 12 give "<GUID>|1.0|3|7|12".
        Return MyBase.Contains(ExtensionGuid.ToString.ToUpper & "|" & Version & "|" & ServerId & "|" & ProviderMethodId & "|" & ParameterId, ServerExtensionMethodParameterRef)
    End Function


#End Region


End Class
