' Holds ServerProperty objects and acts as a lazily filled cache keyed by the "name|serverId"
' string. Entry looks in memory first; on a miss it fetches the property through
' ServerPropertyEngine and adds it, so later lookups with the same name and id are served from
' memory.
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics

Public NotInheritable Class ServerPropertyCollection
    Inherits HelmObjectList(Of ServerProperty)

#Region "    Constants   "

    Private Const CLASS_NAME As String = "ServerPropertyCollection"

#End Region

#Region "    Constructors    "

    Friend Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
    End Sub

#End Region

#Region "    Properties  "

    Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As ServerProperty
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the property exists neither in memory nor in the database, or when an
    ''' exception occurs, which is only logged. Because misses are not remembered, a property that
    ''' does not exist triggers a database query on every call.
    ''' </summary>
    Public Overloads ReadOnly Property Entry(ByVal PropertyName As String, ByVal ServerId As Integer) As ServerProperty
        Get
            Dim output As ServerProperty = Nothing
            Dim subResult As Result = Nothing

            Try
                ' Check to see if the object is in the collection.  
                If Not Contains(PropertyName, ServerId, output) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("Server Property (Name: {0}, Server Id: {1}) is not in the collection. Attempting to retrieve the Server Property from the database.", PropertyName, ServerId))
                    ' The object is not in the collection, retrieve it from the database.
                    subResult = ServerPropertyEngine.GetProperty(PropertyName, ServerId, output)
                    ' Now add the retrieved object to the collection.
                    If subResult.Status = Response.ResponseStatus.Success AndAlso Not output Is Nothing Then
                        ' The object is added only when the engine reports success and actually
                        ' returns one.
                        Me.Add(output)
                    End If
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Server Property from the collection.", ex.Message))
            End Try

            Return output
        End Get
    End Property

#End Region

#Region "    Methods "

    Public Overloads Function Contains(ByVal PropertyName As String, ByVal ServerId As Integer, ByRef ServerPropertyRef As ServerProperty) As Boolean
        ' Builds the same key format as ServerProperty.Key, so the base lookup matches the entries
        ' it stored.
        Return MyBase.Contains(PropertyName & "|" & ServerId, ServerPropertyRef)
    End Function

#End Region

End Class
