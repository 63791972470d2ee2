Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

''' <summary>
''' Represents a collection of Receive Property objects.
''' </summary>
Public NotInheritable Class ReceivePropertyCollection
    Inherits HelmObjectList(Of ReceiveProperty)

#Region "Private Constants"
    Private Const ClassName As String = "ReceivePropertyCollection"
#End Region
#Region "Constructors"
    ''' <summary>
    ''' Initializes a new instance of the ReceivePropertyCollection class.
    ''' </summary>
    Friend Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", _
                  ClassName, _
                  "Constructor", _
                  "Creating a new object instance.")
    End Sub
#End Region
#Region "Entry Methods"
    ''' <summary>
    ''' Returns the Receive Property identified by its position in the collection.
    ''' </summary>
    ''' <param name="Index">The position within the collection of the Receive Property.</param>
    Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) As ReceiveProperty
        Get
            ' Shadows the base indexer so callers get a ReceiveProperty without a cast.
            Return MyBase.Item(Index)
        End Get
    End Property
    ''' <summary>
    ''' Returns the Receive Property identified by its name, Messaging Plug-in Guid, and Account Id.
    ''' </summary>
    ''' <param name="PropertyName">The name of the Receive Property to locate.</param>
    ''' <param name="PluginGuid">The Guid of the Messaging Plug-in of the Receive Property to locate.</param>
    ''' <param name="AccountId">The Account Id of the Account of the Receive Property to locate.</param>
    Friend ReadOnly Property Entry(ByVal PropertyName As String, _
                                   ByVal PluginGuid As Guid, _
                                   ByVal AccountId As Integer) As ReceiveProperty
        Get
            ' Returns Nothing when the property is neither cached nor found in the database,
            ' or when any exception occurs; the exception is logged and not rethrown.
            Dim outRecPropRef As ReceiveProperty = Nothing
            Dim Result As Result = Nothing

            Try
                ' Reading this property can add to the collection, so a getter call has a side
                ' effect.
                If Not Me.Contains(PropertyName, _
                                   PluginGuid, _
                                   AccountId, _
                                   outRecPropRef) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", _
                              ClassName, _
                              "Entry", _
                              String.Format("Receive Property (PropertyName: {0}, PluginGuid: {1}, AccountId: {2}) is not in the collection. Attempting to retrieve the Receive Property from the database.", _
                                            PropertyName, _
                                            PluginGuid, _
                                            AccountId))
                    ' Nothing records a miss, so every read for a property that does not exist
                    ' queries the database again.
                    Result = ReceivePropertyEngine.GetInstance.GetProperty(PropertyName, _
                                                                           PluginGuid, _
                                                                           AccountId, _
                                                                           outRecPropRef)
                    If Result.Status = ResponseStatus.Success AndAlso Not outRecPropRef Is Nothing Then
                        ' Added only when the load succeeded and returned an object; later
                        ' lookups find it only if its Key equals the string Contains builds.
                        Me.Add(outRecPropRef)
                    End If
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", _
                          ClassName, _
                          "Entry", _
                          String.Format("The exception {0} occurred while attempting to retrieve the Receive Property from the collection.", _
                                        ex.Message))
            End Try

            Return outRecPropRef
        End Get
    End Property
#End Region
#Region "Collection Methods"
    ''' <summary>
    ''' Checks if the collection contains a Receive Property with a specified Receive Property name, Messaging Plug-in Guid and Account Id. Outputs the Receive Property if found.
    ''' </summary>
    ''' <param name="PropertyName">The name of the Receive Property to locate.</param>
    ''' <param name="PluginGuid">The Guid of the Messaging Plug-in of the Receive Property to locate.</param>
    ''' <param name="AccountId">The Account Id of the Account of the Receive Property to locate.</param>
    ''' <param name="ReceivePropertyRef">Reference to a Receive Property object into which the Receive Property is output if found.</param>
    ''' <returns>Returns True if the Receive Property exists in the collection, False otherwise.</returns>
    Public Overloads Function Contains(ByVal PropertyName As String, _
                                       ByVal PluginGuid As Guid, _
                                       ByVal AccountId As Integer, _
                                       ByRef ReceivePropertyRef As ReceiveProperty) As Boolean

        ' The key is name|GUID|accountId with the Guid upper-cased to match
        ' ReceiveProperty.Key; Guid.ToString gives lower case, so without ToUpper the strings
        ' would differ. For account 7 the key ends in "|7".
        Return MyBase.Contains(PropertyName & "|" & PluginGuid.ToString.ToUpper & "|" & AccountId, _
                               ReceivePropertyRef)
    End Function
#End Region
End Class
