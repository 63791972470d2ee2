Imports SOLTAVIK.Base
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Diagnostics

''' <summary>
'''   Represents a Limit which has been applied to a Service or System Component (such as a Method of a Service). Several Limits can be applied to a single Resource. Each Limit has a maximum value above which the Limit is not satisfied.
''' </summary>
''' <remarks>
''' <para>Limits are only subject to validation if the Resource to which they are attached is actually consumed.  A Warning message will be returned if a Limit is violated. If more than one Limit is exceeded, each Limit will be reported (multiple warnings).</para>
''' </remarks>
Public NotInheritable Class ServiceLimit
    Inherits ProviderLimit

#Region "Member Variables"

    Private Const ClassName As String = "ServiceLimit"

    Private _action As LimitActionType 'ServiceLimit.Action

    Private _parent As ServiceBase = Nothing

#End Region

#Region "Class Interface"

    Friend Property Parent() As ServiceBase
        Get
            Return _parent
        End Get
        Set(ByVal value As ServiceBase)
            _parent = value
        End Set
    End Property

    ' Return the composite key with the unique id
    Public Overrides ReadOnly Property Key() As String
        Get
            ' Parent must be set before Key is read. Appending the ServiceId keeps one limit
            ' distinct per service, so the same base limit on two services gives two keys.
            Return MyBase.Key & "|" & Parent.ServiceId.ToString
        End Get
    End Property

#End Region

#Region "Member Procedures"

    ''' <summary>
    '''   Initializes a new instance of the <see cref="ServiceLimit">ServiceLimit</see> object with base attributes.
    ''' </summary>
    ''' <param name="LimitName">The name of the Limit. Often in camelCase.</param>
    ''' <param name="LimitFriendlyName">The friendly name of the Limit.</param>
    Friend Sub New(ByVal LimitName As String, _
           ByVal LimitFriendlyName As String, _
           ByVal LimitDataType As DataTypeEnum, _
           ByVal ProviderGuid As Guid, _
           ByVal ProviderTypeCode As Integer, _
           ByVal OnlineServiceTypeCode As Integer, _
           ByVal MethodName As String, _
           ByVal LimitAction As LimitActionType, _
           ByVal CreationDate As Date, _
           ByVal LastModifiedDate As Date)

        MyBase.New(LimitName, LimitFriendlyName, LimitDataType, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, MethodName, LimitAction, CreationDate, LastModifiedDate)

        Const clsMethodName As String = "Constructor"


        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, clsMethodName, "Creating a new object instance.")

    End Sub

    ''' <summary>
    ''' Marking the object dirty makes the next Save persist the new action even when nothing
    ''' else changed.
    ''' </summary>
    Friend Sub SetAction(ByVal Action As LimitActionType)
        _action = Action
        IsDirty = True
    End Sub

    Public Overrides Function Save() As Result

        Const MethodName = "Save"

        Dim returnValue As Result = Nothing
        Dim curResponse As Result = Nothing
        Dim latestService As Service = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, MethodName, String.Format("Attempting to save the Service Limit {0}.", Key))

        ' Ensure the current user has access to perform the operation.
        returnValue = CoreEngine.GetInstance.CheckPermission(PermissionTypeEnum.Update)

        ' If the permission check fails, the permission result is returned as is and nothing
        ' is saved.
        If returnValue.Status = ResponseStatus.Success Then

            ' Save the Limit.
            If IsDirty OrElse IsNew Then
                Try
                    ' A failure here skips both saves and ends in the failure branch below.
                    curResponse = ServiceLimitEngine.GetLatestServiceUsingLimit(Name, ProviderGuid, ProviderType.Code, OnlineServiceType.Code, latestService)
                    If curResponse.Status = ResponseStatus.Success Then
                        ' The shared base limit is written only when no service uses it yet,
                        ' or the parent's version does not compare lower than the latest
                        ' service's version. When the parent is older, curResponse keeps the
                        ' lookup's success, so the service-specific record below is still
                        ' saved.
                        If Not (Not latestService Is Nothing AndAlso Utility.CompareDottedNumber(Parent.Version, latestService.Version) < 0) Then
                            curResponse = MyBase.Save
                        End If
                    End If

                    If curResponse.Status = ResponseStatus.Success Then
                        ' The timestamp is set before the engine save so the stored record
                        ' carries it.
                        Me.LastModifiedDateUTC = DateTime.UtcNow
                        curResponse = ServiceLimitEngine.Save(Me)
                    End If

                    If curResponse.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, MethodName, String.Format("Successfully saved Service Limit {0}.", Key))
                        ' returnValue is the permission result, reused and overwritten with
                        ' the save outcome.
                        returnValue.SetResponse(ResponseStatus.Success, 9, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceSuccess")
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, MethodName, String.Format("Failed to save Service Limit {0}.", Key))
                        returnValue.SetResponse(ResponseStatus.Failure, 14, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError")
                        ' The inner failure is attached as a child so the caller can see which
                        ' step failed.
                        returnValue.AppendChild(curResponse)
                    End If

                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, MethodName, String.Format("The exception {0} occurred while attempting to save the Service Limit.", ex.Message))
                    returnValue.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    ' The stack trace goes to AdvancedErrors, while the main message stays
                    ' generic.
                    returnValue.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Service Limit: {0}.", ex.StackTrace)
                End Try
            Else
                ' Unchanged, saved limits report success without touching storage.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, MethodName, String.Format("No data has changed for Service Limit {0}. A save is not required.", Key))
                returnValue.SetResponse(ResponseStatus.Success, 9, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceSuccess")
            End If
        End If

        Return returnValue

    End Function
    ''' <summary>
    ''' Shadows rather than Overrides, so a call through a ProviderLimit reference reaches only
    ''' the base Delete, not this one.
    ''' </summary>
    Friend Shadows Function Delete() As Result

        Const MethodName = "Delete"

        Dim returnValue As Result = Nothing
        Dim curResponse As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, MethodName, String.Format("Attempting to delete the Service Limit {0}.", Key))

        ' Delete the Limit.
        returnValue = MyBase.Delete

        If returnValue.Status = ResponseStatus.Success Then

            curResponse = ServiceLimitEngine.Delete(Me)

            If curResponse.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, MethodName, String.Format("Successfully deleted Service Limit {0}.", Key))
                returnValue.SetResponse(ResponseStatus.Success, 10, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceSuccess")
                ' IsDeleted is set only when both deletions succeed.
                IsDeleted = True
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, MethodName, String.Format("Failed to delete Service Method {0}.", Key))
                returnValue.SetResponse(ResponseStatus.Failure, 15, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError")
                returnValue.AppendChild(curResponse)
            End If

        End If

        Return returnValue

    End Function

#End Region


End Class
