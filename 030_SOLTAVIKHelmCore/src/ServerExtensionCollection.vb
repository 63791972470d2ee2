' Holds ServerExtension objects and finds them by the guid|version|serverId string that
' ServerExtension.Key produces. Entry works as a read-through cache: on a miss it asks
' ServerExtensionEngine for the record and adds it to the list. The GUID-and-version overload of
' Contains ignores the server and collects the matching items, so callers can see whether any
' server still has that extension.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics

''' -----------------------------------------------------------------------------
''' Project	 : SystemManagement
''' Class	 : ServerExtensionCollection
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Provides access storing information about Server Extensions.
''' </summary>
''' -----------------------------------------------------------------------------
Public NotInheritable Class ServerExtensionCollection
    Inherits HelmObjectList(Of ServerExtension)

#Region "Variables - Private"

    Private Const ClassName As String = "ServerExtensionCollection"

#End Region

#Region "Constructors"
    Public Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub
#End Region

#Region "Properties"

    Default Public Overloads ReadOnly Property Item(ByVal Index As Int32) As ServerExtension
        Get
            ' Typed pass-through to the base list indexer.
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the key is neither in the list nor returned by the engine, or when an
    ''' exception occurs; the exception is only logged.
    ''' </summary>
    Public Overloads ReadOnly Property Entry(ByVal ExtensionGuid As Guid, ByVal ExtensionVersion As String, ByVal ServerId As Int32) As ServerExtension
        Get
            Dim result As Response.Result = Nothing
            Dim extension As ServerExtension = Nothing

            Try
                'Determine if the ServerExtension is not in the ServerExtension collection.
                If Not Me.Contains(ExtensionGuid, ExtensionVersion, ServerId, extension) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Server Extension (Guid: {0}, Version: {1}) is not in the collection. Attempting to retrieve the Server Extension from the database.", ExtensionGuid.ToString, ExtensionVersion, ServerId))
                    'The ServerExtension is not in the collection. Attempt to retrieve the item from the database.
                    result = ServerExtensionEngine.GetExtension(ExtensionGuid, ExtensionVersion, ServerId, extension)

                    'If the Server Extension was retrieved from the database (not nothing), then add it to the Server Extension collection.
                    If result.Status = Response.ResponseStatus.Success AndAlso Not extension Is Nothing Then
                        ' Only a successful, non-Nothing result is cached, so a key the database
                        ' lacks is asked for again on every read.
                        Me.Add(extension)
                    End If
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Server Extension from the collection.", ex.Message))
            End Try

            Return extension
        End Get
    End Property

#End Region

#Region "Methods - Public"

    Public Overloads Function Contains(ByVal ExtensionGuid As Guid, ByVal ExtensionVersion As String, ByVal ServerId As Int32, ByRef ServerExtensionRef As ServerExtension) As Boolean
        ' Builds the same string as ServerExtension.Key; for version 2.1 on server 7 it ends in
        ' "|2.1|7".
        Return MyBase.Contains(ExtensionGuid.ToString + "|" + ExtensionVersion + "|" + ServerId.ToString, ServerExtensionRef)
    End Function

    Public Overloads Function Contains(ByVal ExtensionGuid As Guid, ByVal ExtensionVersion As String, ByVal ServerId As Int32) As Boolean
        Return MyBase.Contains(ExtensionGuid.ToString + "|" + ExtensionVersion + "|" + ServerId.ToString)
    End Function

    Public Overloads Function Contains(ByVal ExtensionGuid As Guid, ByVal ExtensionVersion As String, ByRef ServerExtensionsRef As ServerExtensionCollection) As Boolean
        Dim criteriaFilter As New HelmCollectionFilter

        criteriaFilter.Criteria.Add(New HelmCollectionFilterCriteria("ExtensionGuid", FilterOperators.EqualTo, ExtensionGuid.ToString))
        criteriaFilter.Criteria.Add(New HelmCollectionFilterCriteria("Version", FilterOperators.EqualTo, ExtensionVersion))
        ' The GUID is compared in its Guid.ToString form and the version exactly, with no server
        ' criterion, and matches go into ServerExtensionsRef.
        Me.Filter(criteriaFilter, ServerExtensionsRef)

        Return ServerExtensionsRef.Count > 0
    End Function

#End Region

End Class
