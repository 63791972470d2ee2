' Provides the Shared operations behind an online service: creating it with its service
' associations and limit usage, saving, loading and deleting it through Helm4DB stored procedures,
' choosing services for it from plan template or package resources, and turning broker task
' results into limit usage and daily bandwidth and diskspace rows. ExecuteProvisionMethods builds
' a chain of broker tasks and runs them through CoreEngine. It then passes the result tree to
' SetLimits, which walks the tree recursively and updates the shared OnlineServiceLimitList
' through two private helpers. GetBandWidth and GetDiskspace follow the same path: run broker
' tasks, write one row per reported reading with UpdateBandwidth or UpdateDiskspace, then
' recompute limit totals with UpdateBandwidthUsage or UpdateDiskspaceUsage. Except for Exists,
' which rethrows, the database methods log each SqlError and return a Fail Result instead of
' throwing.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Xml
Imports System.Xml.XPath
Imports SOLTAVIK.Base
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Base.Provider
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

''' <summary>
''' Holds only Shared members and one constant, so callers use it without creating an instance.
''' Friend keeps it inside this assembly and NotInheritable stops other types from deriving from it.
''' </summary>
Friend NotInheritable Class OnlineServiceEngine
    ''' <summary>
    ''' Passed as the class argument of each Log call below, so every log entry written here can be
    ''' traced back to this type.
    ''' </summary>
    Private Const CLASS_NAME As String = "OnlineServiceEngine"

    ''' <summary>
    ''' A Shared constructor runs once, before the first Shared member is used. It only writes a
    ''' debug entry, because the class keeps no state that needs setting up.
    ''' </summary>
    Shared Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
    End Sub

    'Create an Online Service
    Friend Shared Function Create(ByRef OnlineServiceRef As OnlineService, ByRef ServicesRef As ServiceCollection) As Result
        ' Creates an online service in three stages and undoes them on failure. First the row is
        ' saved. Then each chosen service is associated through OnlineServiceServiceEngine.Create.
        ' Then the in-use limit usage is added up the hierarchy. If an association fails, the
        ' saved online service is deleted at once. If a limit update fails, the delete happens in
        ' the final block. Only failed inner results become children of ResultRef, and on success
        ' the result carries OnlineServiceRef.Key as its string.
        Dim ResultRef As New Result
        Dim InnerResultRef As Result = Nothing
        ' Given to each OnlineServiceServiceEngine.Create call as its third argument. The same
        ' local is reused for every service in the loop.
        Dim OnlineServiceServiceRef As OnlineServiceService = Nothing
        Dim OnlineServiceServiceBackupRef As OnlineServiceServiceBackup = Nothing
        ' Set once the online service has been deleted after a failed association. It makes the
        ' limit stage skip, and it stops the failure branch at the end from deleting the same row
        ' a second time.
        Dim DeletedFlag As Boolean = False
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Attempting to add the Online Service {0}.", OnlineServiceRef.Key))
        Try
            'STEP 1: ADD Online Service CLASS to DB
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", "Preparing to create the Online Service on the database.")
            ' The save runs first so the online service exists before anything is associated with
            ' it. A failed save goes to the outer Else branch, which has no cleanup to do.
            InnerResultRef = OnlineServiceRef.Save
            If InnerResultRef.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Successfully created the Online Service {0} on the database.", OnlineServiceRef.Key))
                'STEP 2 Save the Online Service Services
                If Not ServicesRef Is Nothing Then
                    ' When ServicesRef is Nothing or empty, InnerResultRef still holds the
                    ' successful save result, so the limit stage below runs anyway.
                    For Each ServiceRef As Service In ServicesRef
                        'STEP 2: ASSOCIATE THE Online Service TO THE APPROPRIATE ADD Online Service SERVICES.
                        InnerResultRef = OnlineServiceServiceEngine.Create(ServiceRef, OnlineServiceRef, OnlineServiceServiceRef)
                        If InnerResultRef.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Successfully associated the Online Service Id {0} with the Service Id {1}.", OnlineServiceRef.OnlineServiceId, ServiceRef.ServiceId))
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to associate the Online Service Id {0} with the Service Id {1}.", OnlineServiceRef.OnlineServiceId, ServiceRef.ServiceId))
                            ' The failed association is kept as a child so the caller can see why
                            ' creation failed. The result of the delete is appended after it.
                            ResultRef.AppendChild(InnerResultRef)
                            'We need to clean up and remove the Online Service from the effected systems
                            'STEP 1.CRITICAL: DELETE Online Service
                            InnerResultRef = OnlineServiceRef.Delete
                            ResultRef.AppendChild(InnerResultRef)
                            DeletedFlag = True
                            Exit For
                        End If
                    Next
                End If
                'STEP 3 Update the LimitCollection
                If Not DeletedFlag AndAlso InnerResultRef.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", "Preparing to create the Online Service Limits on the database.")
                    ' Each limit the online service reports as in use has its current Usage added,
                    ' with hierarchy updates on, to the limit that GetLimit finds by the same
                    ' name, provider guid and provider type. For example, a limit in use with
                    ' Usage 3 leads to SetUsage(3, Add, True) on its match.
                    For Each LimitRef As OnlineServiceLimit In OnlineServiceRef.GetLimits.InUse
                        'STEP 3.1 SET the usage
                        InnerResultRef = OnlineServiceRef.GetLimit(LimitRef.Name, LimitRef.ProviderGuid, LimitRef.ProviderType.Code).SetUsage(LimitRef.Usage, LimitActionType.Add, True)
                        ' Only an explicit Fail stops the loop. The failing result is kept as a
                        ' child and the limits after it are not processed.
                        If InnerResultRef.Status = ResponseStatus.Fail Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to update the Limit {0} for Online Service {1}.", LimitRef.Key, OnlineServiceRef.Key))
                            ResultRef.AppendChild(InnerResultRef)
                            Exit For
                        End If
                    Next
                End If
                'Step 4: Check if we have a successful result
                If ResultRef.AllStatus = ResponseStatus.Success Then
                    ' This branch is chosen by the AllStatus of ResultRef. Above, that result
                    ' gains children only from failed steps.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", "Successfully created the Online Service Limits on the database.")
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Successfully added Online Service Id {0}.", OnlineServiceRef.OnlineServiceId))
                    'STEP x: Send Notification
                    ResultRef.SetResponse(ResponseStatus.Success, 41, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess", String.Format("domainname={0}", OnlineServiceRef.Name))
                    ' Returns the key of the new online service as the result string, alongside
                    ' the success response.
                    ResultRef.SetString(OnlineServiceRef.Key)
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to created Online Service Id {0} as the required Limits could not be updated.", OnlineServiceRef.OnlineServiceId))
                    ResultRef.SetResponse(ResponseStatus.Fail, 47, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", String.Format("domainname={0}", OnlineServiceRef.Name))
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Preparing to delete Online Service Id {0} from the database.", OnlineServiceRef.OnlineServiceId))
                    'STEP 1.CRITICAL: DELETE Online Service
                    If Not DeletedFlag Then
                        ' Deletes only when the association stage has not already done so. This
                        ' covers the case where a limit update failed after every association
                        ' succeeded.
                        ResultRef.AppendChild(OnlineServiceRef.Delete)
                    End If
                End If
            Else
                ' The save itself failed, so the Fail response is set and the save result is
                ' attached. There is no cleanup on this path.
                ResultRef.SetResponse(ResponseStatus.Fail, 47, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", String.Format("domainname={0}", OnlineServiceRef.Name))
                ResultRef.AppendChild(InnerResultRef)
            End If
        Catch ex As Exception
            'WE QUICK ABORT HERE
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("The exception {0} occurred while attempting to add an Online Service.", ex.Message))
            ' Any exception ends creation here without a delete, so whatever was saved or
            ' associated before the exception stays in place.
            ResultRef.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            ' The stack trace goes into AdvancedErrors, while the exception message goes only to
            ' the error log.
            ResultRef.AdvancedErrors = String.Format("The following exception occurred while attempting to add an Online Service: {0}.", ex.StackTrace)
        End Try
        Return ResultRef
    End Function

    ''' <summary>
    ''' Adapter overload. It copies each OnlineServiceService from the list into a new
    ''' ServiceCollection and calls the ServiceCollection overload with every other argument
    ''' unchanged. Because of the copy, that overload never receives the original list object.
    ''' </summary>
    Friend Shared Function SetLimits(ByRef OnlineServiceRef As OnlineService, ByVal OnlineServiceServices As OnlineServiceServiceList, ByRef ResultRef As Result, ByRef TasksRef As TaskCollection, ByRef OnlineServiceLimitsRef As OnlineServiceLimitList, ByVal InitialiseValue As Boolean) As Result
        Dim ServicesRef As New ServiceCollection
        For Each OnlineServiceServiceRef As OnlineServiceService In OnlineServiceServices
            ServicesRef.Add(OnlineServiceServiceRef)
        Next
        Return SetLimits(OnlineServiceRef, ServicesRef, ResultRef, TasksRef, OnlineServiceLimitsRef, InitialiseValue)
    End Function


    'Set an Online Service's Limits
    Friend Shared Function SetLimits(ByRef OnlineServiceRef As OnlineService, ByVal Services As ServiceCollection, ByRef ResultRef As Result, ByRef TasksRef As TaskCollection, ByRef OnlineServiceLimitsRef As OnlineServiceLimitList, ByVal InitialiseValue As Boolean) As Result
        ' Applies limit usage from one node of a broker result tree, then recurses into the node's
        ' children. A node is handled only when it succeeded and its Key names a task in TasksRef.
        ' The key prefix (s:, oss:, s-ext:, oss-ext:, sb:, oss-sb:) picks which service, extension
        ' or backup in Services owns the limits. A 'limits' payload is applied with
        ' SetProvidedServiceLimitValues. Without a payload, SetServiceLimitValues runs only when
        ' InitialiseValue is True. Each child is passed back into this method, and its Result is
        ' appended to FinalResultRef.
        Dim FinalResultRef As New Result
        ' Decides the final response. The branch that handled this node sets it, and the child
        ' loop only ever sets it to True. A node that matched no branch ends as Fail unless a
        ' child leaves FinalResultRef with an AllStatus of Success.
        Dim SuccessFlag As Boolean = False
        Dim InnerResultRef As Result = Nothing
        Dim LimitedObjectRef As HelmObjectBase = Nothing
        Dim OnlineServiceLimitRef As OnlineServiceLimit = Nothing
        Dim LimitValuesRef As ProviderLimitBaseCollection = Nothing
        ' Stays Nothing when no helper runs or when a helper found nothing to change. The checks
        ' below count Nothing as success.
        Dim LimitResultRef As Result = Nothing
        ' Filled by TasksRef.Contains with the task whose key matches the result key. Its
        ' CommandName decides which service limits the helpers apply.
        Dim CurrentTaskRef As Task = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetLimits", String.Format("Attempting to set the Limits for the Online Service {0}.", OnlineServiceRef.Key))
        Try
            ' When there are no tasks at all, the tree is not walked and the method reports
            ' success.
            If TasksRef.Count <> 0 Then
                ' A failed node, or one whose key is not a task key, skips the prefix branches and
                ' goes straight to the child loop, where its children are still processed.
                If ResultRef.Status = ResponseStatus.Success AndAlso TasksRef.Contains(ResultRef.Key, CurrentTaskRef) Then
                    ' The 'limits' entry is optional. When it is Nothing, each branch below
                    ' initialises limits from the owner's definition instead of applying values
                    ' the broker returned.
                    LimitValuesRef = CType(ResultRef.GetResult("limits"), ProviderLimitBaseCollection)
                    If ResultRef.Key.StartsWith("s:") Then
                        'STEP 1B: Parse value and check if it's a Service Limit
                        LimitedObjectRef = Services.Entry(Int32.Parse(ResultRef.Key.Substring(2)))
                        If Not LimitedObjectRef Is Nothing Then
                            If LimitValuesRef Is Nothing Then
                                'Attempt to initialise the value
                                If InitialiseValue = True Then
                                    ' Initialising applies every ServiceLimit of the service whose
                                    ' Method matches the task's command name. Any
                                    ' OnlineServiceLimit that OnlineServiceLimitsRef does not yet
                                    ' hold is created and added to it.
                                    LimitResultRef = SetServiceLimitValues(OnlineServiceRef.OnlineServiceId, CurrentTaskRef.CommandName, OnlineServiceLimitsRef, CType(LimitedObjectRef, Service).Limits)
                                End If
                            Else
                                'Set the Value
                                LimitResultRef = SetProvidedServiceLimitValues(OnlineServiceRef.OnlineServiceId, CurrentTaskRef.CommandName, OnlineServiceLimitsRef, CType(LimitedObjectRef, Service).Limits, LimitValuesRef)
                            End If
                            ' A Nothing result means no limit needed changing. It counts as
                            ' success, the same as a successful helper result.
                            If LimitResultRef Is Nothing OrElse LimitResultRef.Status = ResponseStatus.Success Then
                                'Success
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetLimits", String.Format("Successfully set the Limits for the Service {0} for Online Service Id {1}.", LimitedObjectRef.Key, OnlineServiceRef.OnlineServiceId))
                                SuccessFlag = True
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetLimits", String.Format("Failed to set the Limits for the Service {0} for the Online Service Id {1}.", LimitedObjectRef.Key, OnlineServiceRef.OnlineServiceId))
                                SuccessFlag = False
                            End If
                        End If
                    ElseIf ResultRef.Key.StartsWith("oss:") Then
                        'STEP 1C: Parse value and check if it's an Online Service Service Limit
                        LimitedObjectRef = Services.Entry(ResultRef.Key.Substring(4))
                        If Not LimitedObjectRef Is Nothing Then
                            If LimitValuesRef Is Nothing Then
                                'Attempt to initialise the value
                                If InitialiseValue = True Then
                                    LimitResultRef = SetServiceLimitValues(OnlineServiceRef.OnlineServiceId, CurrentTaskRef.CommandName, OnlineServiceLimitsRef, CType(LimitedObjectRef, Service).Limits)
                                End If
                            Else
                                'Set the Value
                                LimitResultRef = SetProvidedServiceLimitValues(OnlineServiceRef.OnlineServiceId, CurrentTaskRef.CommandName, OnlineServiceLimitsRef, CType(LimitedObjectRef, Service).Limits, LimitValuesRef)
                            End If
                            If LimitResultRef Is Nothing OrElse LimitResultRef.Status = ResponseStatus.Success Then
                                'Success
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetLimits", String.Format("Successfully set the Limits for the Online Service Service {0} for the Online Service Id {1}.", LimitedObjectRef.Key, OnlineServiceRef.OnlineServiceId))
                                SuccessFlag = True
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetLimits", String.Format("Failed to set the Limits for the Online Service Service {0} for the Online Service Id {1}.", LimitedObjectRef.Key, OnlineServiceRef.OnlineServiceId))
                                SuccessFlag = False
                            End If
                        End If
                    ElseIf ResultRef.Key.StartsWith("s-ext:") Then
                        'STEP 1D: Parse value and check if it's a Service Extension Limit
                        For Each ServiceRef As Service In Services
                            ' "s-ext:" keys carry the extension id and its service id. The
                            ' first service whose Extensions holds that extension id is used.
                            LimitedObjectRef = ServiceRef.Extensions.Entry(Int32.Parse(ResultRef.Key.Substring(6).Split(New Char() {"|"c})(0)))
                            If Not LimitedObjectRef Is Nothing Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetLimits", String.Format("Located the Service Extension by Key {0} for Online Service Id {1}.", LimitedObjectRef.Key, OnlineServiceRef.OnlineServiceId))
                                Exit For
                            End If
                        Next
                        ' When no service holds the extension, this node changes nothing and
                        ' leaves SuccessFlag as it was.
                        If Not LimitedObjectRef Is Nothing Then
                            If LimitValuesRef Is Nothing Then
                                'Attempt to initialise the value
                                If InitialiseValue = True Then
                                    LimitResultRef = SetServiceLimitValues(OnlineServiceRef.OnlineServiceId, CurrentTaskRef.CommandName, OnlineServiceLimitsRef, CType(LimitedObjectRef, ServiceExtension).Limits)
                                End If
                            Else
                                'Set the Value
                                LimitResultRef = SetProvidedServiceLimitValues(OnlineServiceRef.OnlineServiceId, CurrentTaskRef.CommandName, OnlineServiceLimitsRef, CType(LimitedObjectRef, ServiceExtension).Limits, LimitValuesRef)
                            End If
                            If LimitResultRef Is Nothing OrElse LimitResultRef.Status = ResponseStatus.Success Then
                                'Success
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetLimits", String.Format("Successfully set the Limits for the Service Extension {0} for Online Service Id {1}.", LimitedObjectRef.Key, OnlineServiceRef.OnlineServiceId))
                                SuccessFlag = True
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetLimits", String.Format("Failed to set the Limits for the Service Extension {0} for the Online Service Id {1}.", LimitedObjectRef.Key, OnlineServiceRef.OnlineServiceId))
                                SuccessFlag = False
                            End If
                        End If
                    ElseIf ResultRef.Key.StartsWith("oss-ext:") Then
                        'STEP 1E: Parse value and check if it's an Online Service Service Extension Limit
                        Dim Values() As String = ResultRef.Key.Substring(8).Split(New Char() {"|"c})
                        ' Iterating with an explicit OnlineServiceService type casts every entry
                        ' of Services. An entry of another Service type throws
                        ' InvalidCastException, which the outer Catch turns into a Fail.
                        For Each ServiceRef As OnlineServiceService In Services
                            For Each OnlineServiceExtensionRef As OnlineServiceServiceExtension In ServiceRef.Extensions
                                If String.Compare(OnlineServiceExtensionRef.Key, String.Format("{0}|{1}|{2}", Values(0), Values(1), Values(2)), True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                                    LimitedObjectRef = OnlineServiceExtensionRef
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetLimits", String.Format("Located the Online Service Service Extension by Key {0} for Online Service Id {1}.", LimitedObjectRef.Key, OnlineServiceRef.OnlineServiceId))
                                    Exit For
                                End If
                                ' Checked on every inner pass. Once a match is stored, each later
                                ' inner loop stops after its first comparison, while the outer
                                ' loop still walks the remaining services.
                                If Not LimitedObjectRef Is Nothing Then
                                    Exit For
                                End If
                            Next
                        Next
                        If Not LimitedObjectRef Is Nothing Then
                            If LimitValuesRef Is Nothing Then
                                'Attempt to initialise the value
                                If InitialiseValue = True Then
                                    ' The matched object is cast to ServiceExtension to reach its
                                    ' Limits. The cast throws InvalidCastException unless the
                                    ' object is of that type.
                                    LimitResultRef = SetServiceLimitValues(OnlineServiceRef.OnlineServiceId, CurrentTaskRef.CommandName, OnlineServiceLimitsRef, CType(LimitedObjectRef, ServiceExtension).Limits)
                                End If
                            Else
                                'Set the Value
                                LimitResultRef = SetProvidedServiceLimitValues(OnlineServiceRef.OnlineServiceId, CurrentTaskRef.CommandName, OnlineServiceLimitsRef, CType(LimitedObjectRef, ServiceExtension).Limits, LimitValuesRef)
                            End If
                            If LimitResultRef Is Nothing OrElse LimitResultRef.Status = ResponseStatus.Success Then
                                'Success
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetLimits", String.Format("Successfully set the Limits for Online Service Service Extension {0} for the Online Service Id {1}.", LimitedObjectRef.Key, OnlineServiceRef.OnlineServiceId))
                                SuccessFlag = True
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetLimits", String.Format("Failed to set the Limits for Online Service Service Extension {0} for the Online Service Id {1}.", LimitedObjectRef.Key, OnlineServiceRef.OnlineServiceId))
                                SuccessFlag = False
                            End If
                        End If
                    ElseIf ResultRef.Key.StartsWith("sb:") Then
                        'STEP 1F: Parse value and check if it's a Service Backup Limit
                        Dim Values() As String = ResultRef.Key.Substring(3).Split(New Char() {"|"c})
                        For Each ServiceRef As Service In Services
                            For Each ServiceBackupRef As ServiceBackup In ServiceRef.Backups
                                If String.Compare(ServiceBackupRef.Key, String.Format("{0}|{1}", Values(0), Values(1)), True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                                    LimitedObjectRef = ServiceBackupRef
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetLimits", String.Format("Located the Service Backup by Key {0} for Online Service Id {1}.", LimitedObjectRef.Key, OnlineServiceRef.OnlineServiceId))
                                    Exit For
                                End If
                            Next
                            ' Here the check sits after the inner loop, so the outer loop stops at
                            ' the service that holds the first matching backup.
                            If Not LimitedObjectRef Is Nothing Then
                                Exit For
                            End If
                        Next
                        If Not LimitedObjectRef Is Nothing Then
                            If LimitValuesRef Is Nothing Then
                                'Attempt to initialise the value
                                If InitialiseValue = True Then
                                    LimitResultRef = SetServiceLimitValues(OnlineServiceRef.OnlineServiceId, CurrentTaskRef.CommandName, OnlineServiceLimitsRef, CType(LimitedObjectRef, ServiceBackup).Limits)
                                End If
                            Else
                                'Set the Value
                                LimitResultRef = SetProvidedServiceLimitValues(OnlineServiceRef.OnlineServiceId, CurrentTaskRef.CommandName, OnlineServiceLimitsRef, CType(LimitedObjectRef, ServiceBackup).Limits, LimitValuesRef)
                            End If
                            If LimitResultRef Is Nothing OrElse LimitResultRef.Status = ResponseStatus.Success Then
                                'Success
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetLimits", String.Format("Successfully set the Limits for the Service Backup {0} for Online Service Id {1}.", LimitedObjectRef.Key, OnlineServiceRef.OnlineServiceId))
                                SuccessFlag = True
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetLimits", String.Format("Failed to set the Limits for the Service Backup {0} for the Online Service Id {1}.", LimitedObjectRef.Key, OnlineServiceRef.OnlineServiceId))
                                SuccessFlag = False
                            End If
                        End If
                    ElseIf ResultRef.Key.StartsWith("oss-sb:") Then
                        'STEP 1G: Parse value and check if it's an Online Service Service Backup Limit
                        Dim Values() As String = ResultRef.Key.Substring(7).Split(New Char() {"|"c})
                        ' As in the 'oss-ext:' branch, every entry of Services must be an
                        ' OnlineServiceService, or the typed loop throws InvalidCastException.
                        For Each ServiceRef As OnlineServiceService In Services
                            For Each ServiceBackupRef As OnlineServiceServiceBackup In ServiceRef.Backups
                                If String.Compare(ServiceBackupRef.Key, String.Format("{0}|{1}|{2}", Values(0), Values(1), Values(2)), True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                                    LimitedObjectRef = ServiceBackupRef
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetLimits", String.Format("Located the Online Service Service Backup by Key {0} for Online Service {1}.", LimitedObjectRef.Key, OnlineServiceRef.Key))
                                    Exit For
                                End If
                                If Not LimitedObjectRef Is Nothing Then
                                    Exit For
                                End If
                            Next
                        Next
                        If Not LimitedObjectRef Is Nothing Then
                            If LimitValuesRef Is Nothing Then
                                'Attempt to initialise the value
                                If InitialiseValue = True Then
                                    LimitResultRef = SetServiceLimitValues(OnlineServiceRef.OnlineServiceId, CurrentTaskRef.CommandName, OnlineServiceLimitsRef, CType(LimitedObjectRef, OnlineServiceServiceBackup).Limits)
                                End If
                            Else
                                'Set the Value
                                LimitResultRef = SetProvidedServiceLimitValues(OnlineServiceRef.OnlineServiceId, CurrentTaskRef.CommandName, OnlineServiceLimitsRef, CType(LimitedObjectRef, OnlineServiceServiceBackup).Limits, LimitValuesRef)
                            End If
                            If LimitResultRef Is Nothing OrElse LimitResultRef.Status = ResponseStatus.Success Then
                                'Success
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetLimits", String.Format("Successfully set the Limits for Online Service Service Backup {0} for the Online Service {1}.", LimitedObjectRef.Key, OnlineServiceRef.Key))
                                SuccessFlag = True
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetLimits", String.Format("Failed to set the Limits for Online Service Service Backup {0} for the Online Service {1}.", LimitedObjectRef.Key, OnlineServiceRef.Key))
                                SuccessFlag = False
                            End If
                        End If
                    End If
                End If
                ' Children are read through the NextChild cursor until it returns Nothing.
                ' ResetPointer is called first, before any child is read.
                ResultRef.ResetPointer()
                Do
                    InnerResultRef = ResultRef.NextChild
                    If Not InnerResultRef Is Nothing Then
                        ' Each child is handled by the same method as a node of its own, with the
                        ' same services, tasks, limit list and InitialiseValue, so a tree of any
                        ' depth is covered. The child's Result is appended to FinalResultRef.
                        FinalResultRef.AppendChild(SetLimits(OnlineServiceRef, Services, InnerResultRef, TasksRef, OnlineServiceLimitsRef, InitialiseValue))
                        ' AllStatus is read on FinalResultRef as a whole after each append, not on
                        ' the single child just added.
                        If FinalResultRef.AllStatus = ResponseStatus.Success Then
                            SuccessFlag = True
                        End If
                    End If
                Loop Until InnerResultRef Is Nothing
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetLimits", String.Format("There were no Tasks executed for the Online Service Id {0}.", OnlineServiceRef.OnlineServiceId))
                ' No tasks means there was nothing to apply, which counts as a successful refresh.
                SuccessFlag = True
            End If
            If SuccessFlag = True Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetLimits", String.Format("Successfully refreshed the Limit Usage for Online Service {0}.", OnlineServiceRef.Key))
                'Send Notification
                FinalResultRef.SetResponse(ResponseStatus.Success, 8, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetLimits", String.Format("Failed to refresh the Limit Usage for Online Service {0}.", OnlineServiceRef.Key))
                FinalResultRef.SetResponse(ResponseStatus.Fail, 70, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError")
            End If
        Catch ex As Exception
            'WE QUICK ABORT HERE
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetLimits", String.Format("The exception {0} occurred while attempting to set the Online Service Limits.", ex.Message))
            FinalResultRef.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            ' As elsewhere, the stack trace goes into AdvancedErrors and the message only to the
            ' error log.
            FinalResultRef.AdvancedErrors = String.Format("The following exception occurred while attempting to set the Online Service Limits: {0}", ex.StackTrace)
        End Try
        Return FinalResultRef
    End Function

    ''' <summary>
    ''' Applies the limit values a broker task returned. A non-negative value is written with Set to
    ''' the first OnlineServiceLimit whose Name matches, ignoring case. A value that is negative or
    ''' matches no limit falls back to the first ServiceLimit whose Method equals the command,
    ''' unless the command is GetLimits. An existing matching limit gets usage 1 with that
    ''' ServiceLimit's Action; otherwise a new limit is created and added. The first result becomes
    ''' the root and later ones its children; Nothing means nothing was touched.
    ''' </summary>
    Private Shared Function SetProvidedServiceLimitValues(ByVal OnlineServiceId As Integer, ByVal CommandName As String, ByRef OnlineServiceLimitsRef As OnlineServiceLimitList, ByRef ServiceLimitsRef As ServiceLimitCollection, ByRef LimitValuesRef As ProviderLimitBaseCollection) As Result
        Dim ResultRef As Result = Nothing
        Dim SuccessFlag As Boolean = False
        Dim LimitRef As OnlineServiceLimit = Nothing
        ' Example: values Disk=500 and Count=-1 for the command 'AddSite'. Disk matches an
        ' existing limit and is Set to 500. Count is negative, so the fallback finds the first
        ' ServiceLimit with Method 'AddSite' and applies usage 1 with that limit's Action.
        For Each LimitValue As ProviderLimitBase In LimitValuesRef.Values
            ' Reset for each value, so whether the fallback runs depends on that value alone.
            SuccessFlag = False
            ' Negative values are never written directly. They always go to the fallback below.
            If LimitValue.Value >= 0 Then
                'Set the Online Service Limit
                For Each OnlineServiceLimitRef As OnlineServiceLimit In OnlineServiceLimitsRef
                    If String.Compare(LimitValue.Name, OnlineServiceLimitRef.Name, True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                        If ResultRef Is Nothing Then
                            ResultRef = OnlineServiceLimitRef.SetUsage(LimitValue.Value, LimitActionType.Set, False)
                        Else
                            ResultRef.AppendChild(OnlineServiceLimitRef.SetUsage(LimitValue.Value, LimitActionType.Set, False))
                        End If
                        SuccessFlag = True
                        Exit For
                    End If
                Next
            End If
            ' The fallback runs once for each unmatched value, so two unmatched values under the
            ' same command apply that method's limit twice.
            If SuccessFlag = False AndAlso String.Compare(CommandName, "GetLimits", True) <> 0 Then
                'Add Service Limits
                For Each ServiceLimitRef As ServiceLimit In ServiceLimitsRef
                    ' Only the first ServiceLimit whose Method matches the command is used,
                    ' because the loop exits after handling it.
                    If String.Compare(ServiceLimitRef.Method, CommandName, True) = 0 Then
                        'Create a new OnlineServiceLimit object
                        If OnlineServiceLimitsRef.Contains(ServiceLimitRef.Name, ServiceLimitRef.ProviderGuid, ServiceLimitRef.ProviderType.Code, ServiceLimitRef.OnlineServiceType.Code, OnlineServiceId, LimitRef) Then
                            If ResultRef Is Nothing Then
                                ResultRef = LimitRef.SetUsage(1, ServiceLimitRef.Action, False)
                            Else
                                ResultRef.AppendChild(LimitRef.SetUsage(1, ServiceLimitRef.Action, False))
                            End If
                        Else
                            'Add Limit if it wasn't found
                            LimitRef = New OnlineServiceLimit(ServiceLimitRef.Name, ServiceLimitRef.GetFriendlyName(False), ServiceLimitRef.Type, OnlineServiceId, ServiceLimitRef.ProviderGuid, ServiceLimitRef.ProviderType.Code, ServiceLimitRef.OnlineServiceType.Code, True, 0, DateTime.UtcNow, DateTime.UtcNow)
                            If Not OnlineServiceId = -1 Then
                                If ResultRef Is Nothing Then
                                    ResultRef = LimitRef.SetUsage(1, LimitActionType.Set, False)
                                Else
                                    ResultRef.AppendChild(LimitRef.SetUsage(1, LimitActionType.Set, False))
                                End If
                            End If
                            ' Adding the new limit to the shared list lets later values and later
                            ' calls find it through Contains instead of creating another.
                            OnlineServiceLimitsRef.Add(LimitRef)
                        End If
                        Exit For
                    End If
                Next
            End If
        Next
        Return ResultRef
    End Function

    ''' <summary>
    ''' Initialises limits from a definition when the broker returned no values. Every ServiceLimit
    ''' whose Method equals CommandName, ignoring case, is applied, not only the first. An existing
    ''' matching OnlineServiceLimit gets usage 1 with that limit's Action. A missing one is created
    ''' at 0, given usage 1 unless OnlineServiceId is -1, and added to OnlineServiceLimitsRef.
    ''' Returns Nothing when no ServiceLimit matches the command.
    ''' </summary>
    Private Shared Function SetServiceLimitValues(ByVal OnlineServiceId As Integer, ByVal CommandName As String, ByRef OnlineServiceLimitsRef As OnlineServiceLimitList, ByRef ServiceLimitsRef As ServiceLimitCollection) As Result
        Dim ResultRef As Result = Nothing
        Dim LimitRef As OnlineServiceLimit = Nothing
        For Each ServiceLimitRef As ServiceLimit In ServiceLimitsRef
            If String.Compare(ServiceLimitRef.Method, CommandName, True) = 0 Then
                'Create a new OnlineServiceLimit object
                If OnlineServiceLimitsRef.Contains(ServiceLimitRef.Name, ServiceLimitRef.ProviderGuid, ServiceLimitRef.ProviderType.Code, ServiceLimitRef.OnlineServiceType.Code, OnlineServiceId, LimitRef) Then
                    If ResultRef Is Nothing Then
                        ResultRef = LimitRef.SetUsage(1, ServiceLimitRef.Action, False)
                    Else
                        ResultRef.AppendChild(LimitRef.SetUsage(1, ServiceLimitRef.Action, False))
                    End If
                Else
                    'Add Limit if it wasn't found
                    LimitRef = New OnlineServiceLimit(ServiceLimitRef.Name, ServiceLimitRef.GetFriendlyName(False), ServiceLimitRef.Type, OnlineServiceId, ServiceLimitRef.ProviderGuid, ServiceLimitRef.ProviderType.Code, ServiceLimitRef.OnlineServiceType.Code, True, 0, DateTime.UtcNow, DateTime.UtcNow)
                    If Not OnlineServiceId = -1 Then
                        ' For a newly created limit, Add and Set both become Set 1, because adding
                        ' 1 to a starting usage of 0 and setting it to 1 give the same value. Any
                        ' other action is passed through unchanged.
                        Select Case ServiceLimitRef.Action
                            Case LimitActionType.Add, LimitActionType.Set
                                If ResultRef Is Nothing Then
                                    ResultRef = LimitRef.SetUsage(1, LimitActionType.Set, False)
                                Else
                                    ResultRef.AppendChild(LimitRef.SetUsage(1, LimitActionType.Set, False))
                                End If
                            Case Else
                                If ResultRef Is Nothing Then
                                    ResultRef = LimitRef.SetUsage(1, ServiceLimitRef.Action, False)
                                Else
                                    ResultRef.AppendChild(LimitRef.SetUsage(1, ServiceLimitRef.Action, False))
                                End If
                        End Select
                    End If
                    OnlineServiceLimitsRef.Add(LimitRef)
                End If
            End If
        Next
        Return ResultRef
    End Function

    'Retrieve a Collection of Public Properties
    Friend Shared Function GetPublicProperties(ByRef OnlineServiceServiceRef As OnlineServiceService, ByRef OnlineServiceServicesRef As OnlineServiceServiceList) As PublicPropertiesCollection
        ' Builds the public property list for a task aimed at OnlineServiceServiceRef. For each
        ' service of the online service that has public properties, its parent server's
        ' NetBiosName and IPAddress are added first. Then its public properties are added, unless
        ' it is the target itself, checked by ServiceId. Extensions with public properties add
        ' their server name, IP and all their public properties. An exception is logged and the
        ' partly filled collection is returned.
        Dim ResultsRef As New PublicPropertiesCollection
        Dim SelfFlag As Boolean = False
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPublicProperties", String.Format("Attempting to retrieve Public Properties for Online Service Service {0}.", OnlineServiceServiceRef.Key))
        Try
            For Each ServiceRef As OnlineServiceService In OnlineServiceServicesRef
                Dim PropertiesRef As ServicePropertyCollection = ServiceRef.Properties.GetPublic
                If PropertiesRef.Count <> 0 Then
                    ' True when the service runs on the target's server. It is recomputed only for
                    ' services that have public properties, and the extension entries below reuse
                    ' whatever value was last set, starting from False.
                    SelfFlag = (OnlineServiceServiceRef.ServerId = ServiceRef.ServerId)
                    ResultsRef.Add(New PublicProperty(ServiceRef.Type.Code, "NetBiosName", ServiceRef.ParentServer.Name, SelfFlag))
                    ResultsRef.Add(New PublicProperty(ServiceRef.Type.Code, "IPAddress", ServiceRef.ParentServer.CommunicationIp, SelfFlag))
                    For Each Propertyref As ServiceProperty In PropertiesRef
                        ' The target's own server name and IP are still listed above. Only its
                        ' individual properties are left out.
                        If Not OnlineServiceServiceRef.ServiceId = ServiceRef.ServiceId Then
                            ResultsRef.Add(New PublicProperty(ServiceRef.Type.Code, Propertyref.Name, Propertyref.Value, SelfFlag))
                        End If
                    Next
                End If
                'Get the Online Service Service Extension Properties
                For Each ServiceExtensionRef As ServiceExtension In ServiceRef.Extensions
                    ' Extensions are scanned for every service, including services that have no
                    ' public properties of their own.
                    Dim ExtensionPropertiesRef As ServicePropertyCollection = ServiceExtensionRef.Properties(False).GetPublic
                    If ExtensionPropertiesRef.Count <> 0 Then
                        ResultsRef.Add(New PublicProperty(ServiceExtensionRef.Type.Code, "NetBiosName", ServiceExtensionRef.ParentServer.Name, SelfFlag))
                        ResultsRef.Add(New PublicProperty(ServiceExtensionRef.Type.Code, "IPAddress", ServiceExtensionRef.ParentServer.CommunicationIp, SelfFlag))
                        For Each Propertyref As ServiceProperty In ExtensionPropertiesRef
                            ResultsRef.Add(New PublicProperty(ServiceExtensionRef.Type.Code, Propertyref.Name, Propertyref.Value, SelfFlag))
                        Next
                    End If
                Next
            Next
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPublicProperties", String.Format("Successfully retrieved Public Properties for Online Service Service {0}.", OnlineServiceServiceRef.Key))
        Catch ex As Exception
            'WE QUICK ABORT HERE
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPublicProperties", String.Format("The exception {0} occurred while attempting to retrieve the Public Properties for an Online Service Service.", ex.Message))
        End Try
        ' Returned even after an exception, holding whatever was added before the exception.
        Return ResultsRef
    End Function


    'Retrieve a Collection of Public Properties
    Friend Shared Function GetPublicProperties(ByRef OnlineServiceServiceExtensionRef As OnlineServiceServiceExtension, ByRef OnlineServiceServicesRef As OnlineServiceServiceList) As PublicPropertiesCollection
        ' Counterpart of the service overload for an extension target. Every service's public
        ' properties are included, and SelfFlag compares each server with the extension's
        ' ServerId. Within extensions, only those whose ServiceId equals the target's have their
        ' individual properties left out; their server name and IP are still listed.
        Dim ResultsRef As New PublicPropertiesCollection
        Dim SelfFlag As Boolean = False
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPublicProperties", String.Format("Attempting to retrieve Public Properties for Service  Extension {0}.", OnlineServiceServiceExtensionRef.Key))
        Try
            For Each ServiceRef As OnlineServiceService In OnlineServiceServicesRef
                Dim PropertiesRef As ServicePropertyCollection = ServiceRef.Properties.GetPublic
                If PropertiesRef.Count <> 0 Then
                    SelfFlag = (ServiceRef.ServerId = OnlineServiceServiceExtensionRef.ServerId)
                    ResultsRef.Add(New PublicProperty(ServiceRef.Type.Code, "NetBiosName", ServiceRef.ParentServer.Name, SelfFlag))
                    ResultsRef.Add(New PublicProperty(ServiceRef.Type.Code, "IPAddress", ServiceRef.ParentServer.CommunicationIp, SelfFlag))
                    For Each Propertyref As ServiceProperty In PropertiesRef
                        ResultsRef.Add(New PublicProperty(ServiceRef.Type.Code, Propertyref.Name, Propertyref.Value, SelfFlag))
                    Next
                End If
                'Get the Service Extension Properties
                For Each ServiceExtensionRef As ServiceExtension In ServiceRef.Extensions
                    Dim ExtensionPropertiesRef As ServicePropertyCollection = ServiceExtensionRef.Properties(False).GetPublic
                    If ExtensionPropertiesRef.Count <> 0 Then
                        ' Unlike the service overload, SelfFlag is recomputed for each extension
                        ' from the extension's own server.
                        SelfFlag = (ServiceExtensionRef.ServerId = OnlineServiceServiceExtensionRef.ServerId)
                        ResultsRef.Add(New PublicProperty(ServiceExtensionRef.Type.Code, "NetBiosName", ServiceExtensionRef.ParentServer.Name, SelfFlag))
                        ResultsRef.Add(New PublicProperty(ServiceExtensionRef.Type.Code, "IPAddress", ServiceExtensionRef.ParentServer.CommunicationIp, SelfFlag))
                        For Each Propertyref As ServiceProperty In ExtensionPropertiesRef
                            ' The check is by ServiceId, so any extension that shares the target's
                            ' ServiceId is treated as the target.
                            If Not OnlineServiceServiceExtensionRef.ServiceId = ServiceExtensionRef.ServiceId Then
                                ResultsRef.Add(New PublicProperty(ServiceExtensionRef.Type.Code, Propertyref.Name, Propertyref.Value, SelfFlag))
                            End If
                        Next
                    End If
                Next
            Next
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPublicProperties", String.Format("Successfully retrieved Public Properties for Service Extension {0}.", OnlineServiceServiceExtensionRef.Key))
        Catch ex As Exception
            'WE QUICK ABORT HERE
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPublicProperties", String.Format("The exception {0} occurred while attempting to retrieve the Public Properties for A Service Extension.", ex.Message))
        End Try
        Return ResultsRef
    End Function

    'Check if a Online Service exists
    Friend Shared Function Exists(ByVal [Name] As String, ByVal OnlineServiceTypeCode As Integer) As Boolean
        ' Returns the IsActive output of CheckOnlineServiceExists. A SQL failure is logged and
        ' then passed on to the caller, as are all other exceptions.
        Dim IsActive As Boolean = False
        Dim ResultRef As New Result
        'Connect to the database
        Dim ConnRef As New SqlConnection
        Dim ReaderRef As IDataReader = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Exists", "Attempting to determine if an Online Service exists on the database.")
        'Connect to the database
        ConnRef.ConnectionString = HelmData.GetInstance.GetConnStr
        Try
            'Open the Connection
            ConnRef.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Exists", String.Format("Executing stored procedure CheckOnlineServiceExists with parameters (@Name: {0}, @OnlineServiceTypeCode: {1}).", [Name], OnlineServiceTypeCode))
            Dim SPRETVALUE As Integer
            ' IsActive is passed as an output argument and is the value this method returns. It
            ' starts as False, so it stays False unless the stored procedure call sets it.
            SPRETVALUE = Helm4DB.CheckOnlineServiceExists(ConnRef, [Name], OnlineServiceTypeCode, IsActive, Nothing)
            If SPRETVALUE = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Exists", "The stored procedure CheckOnlineServiceExists executed successfully.")
                ResultRef.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=CheckOnlineServiceExists")
            End If
        Catch ex As SqlException
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Exists", "The stored procedure CheckOnlineServiceExists failed with the following exceptions...")
            ResultRef.SetResponse(ResponseStatus.Fail, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=CheckOnlineServiceExists")
            Dim Sqle As SqlError
            ' One SqlException can carry several errors, so each is logged with its procedure,
            ' number and message.
            For Each Sqle In ex.Errors
                Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Exists", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", Sqle.Procedure, Sqle.Number, Sqle.Message))
            Next
            ResultRef.AdvancedErrors = String.Format("An exception occurred while attempting to check for an Online Service: {0}", ex.StackTrace)
            ' Finally still runs on this path, so the connection is closed before the exception
            ' reaches the caller.
            Throw
        Finally
            If Not ReaderRef Is Nothing Then
                ReaderRef.Dispose()
            End If
            ' Close and Dispose are guarded by the connection state, so a connection that never
            ' opened is not touched.
            If ConnRef.State = ConnectionState.Open Then
                ConnRef.Close()
                ConnRef.Dispose()
            End If
        End Try
        Return IsActive
    End Function

    Friend Shared Function GetOnlineService(ByVal OnlineServiceId As Integer, ByRef OnlineServiceRef As OnlineService) As Result
        ' Loads one online service by id. The first reader row becomes an OnlineService, which is
        ' wrapped in a Domain when its type code is DOMAIN and then assigned to OnlineServiceRef.
        ' The date columns hold tick counts and are rebuilt as UTC DateTime values.
        Dim ResultRef As New Result
        'Connect to the database
        Dim ConnRef As New SqlConnection
        Dim ReaderRef As IDataReader = Nothing
        Dim OnlineServiceInnerRef As OnlineService = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOnlineService", "Attempting to retrieve an Online Service from the database.")
        'Connect to the database
        ConnRef.ConnectionString = HelmData.GetInstance.GetConnStr
        Try
            'Open the Connection
            ConnRef.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOnlineService", String.Format("Executing stored procedure OnlineServiceGet with parameters (@OnlineServiceId: {0}).", OnlineServiceId))
            Dim SPRETVALUE As Integer
            SPRETVALUE = Helm4DB.OnlineServiceGet(ConnRef, OnlineServiceId, ReaderRef)
            If SPRETVALUE = 0 Then
                Dim IsDomain As Boolean
                ' With no row, OnlineServiceRef is left as the caller passed it, while the result
                ' still reports success. Callers therefore need to check the reference as well as
                ' the status.
                If ReaderRef.Read Then
                    ' CType of a DBNull column value to Integer throws InvalidCastException. That
                    ' is not a SqlException, so it is not caught here and reaches the caller after
                    ' Finally runs.
                    Dim InnerOnlineServiceId As Integer = CType(ReaderRef.Item("OnlineServiceId"), Integer)
                    Dim OnlineServiceTypeCode As Integer = CType(ReaderRef.Item("OnlineServiceTypeCode"), Integer)
                    Dim OnlineServiceName As String = CType(ReaderRef.Item("Name"), String)
                    Dim AccountId As Integer = CType(ReaderRef.Item("AccountId"), Integer)
                    Dim PackageId As Integer = CType(ReaderRef.Item("PackageId"), Integer)
                    Dim PlanTemplateId As Integer = CType(ReaderRef.Item("PlanTemplateId"), Integer)
                    ' The column holds ticks of 100 nanoseconds each; a value of 0 would give
                    ' DateTime.MinValue.
                    Dim CreationDate As DateTime = New DateTime(CType(ReaderRef.Item("CreationDate"), Long), DateTimeKind.Utc)
                    Dim LastModifiedDate As DateTime = New DateTime(CType(ReaderRef.Item("LastModifiedDate"), Long), DateTimeKind.Utc)
                    OnlineServiceInnerRef = New OnlineService(InnerOnlineServiceId, OnlineServiceTypeCode, OnlineServiceName, AccountId, PackageId, PlanTemplateId, CreationDate, LastModifiedDate)
                    IsDomain = (OnlineServiceInnerRef.OnlineServiceType.Code = OnlineServiceType.Types.DOMAIN)
                    If IsDomain Then
                        ' Domain rows come back as a Domain built from the plain object, so
                        ' callers can tell the two apart by type. All other types come back as the
                        ' base OnlineService.
                        OnlineServiceRef = New Domain(OnlineServiceInnerRef)
                    Else
                        OnlineServiceRef = OnlineServiceInnerRef
                    End If
                    ReaderRef.Close()
                End If
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOnlineService", "The stored procedure OnlineServiceGet executed successfully.")
                ResultRef.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceGet")
            End If
        Catch ex As SqlException
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOnlineService", "The stored procedure OnlineServiceGet failed with the following exceptions...")
            ResultRef.SetResponse(ResponseStatus.Fail, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceGet")
            Dim Sqle As SqlError
            For Each Sqle In ex.Errors
                Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOnlineService", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", Sqle.Procedure, Sqle.Number, Sqle.Message))
            Next
            ' The SqlException is not rethrown here. The Fail result carrying the stack trace is
            ' returned instead.
            ResultRef.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve an Online Service: {0}", ex.StackTrace)
        Finally
            If Not ReaderRef Is Nothing Then
                ReaderRef.Dispose()
            End If
            If ConnRef.State = ConnectionState.Open Then
                ConnRef.Close()
                ConnRef.Dispose()
            End If
        End Try
        Return ResultRef
    End Function

    ''' <summary>
    ''' Overload with no type filter: it passes OnlineServiceType.Types.ALL to the typed overload.
    ''' </summary>
    Friend Shared Function GetOnlineServices(ByVal AccountId As Integer, ByRef OnlineServicesRef As HelmObjectList(Of OnlineService)) As Result
        Return GetOnlineServices(AccountId, OnlineServiceType.Types.ALL, OnlineServicesRef)
    End Function

    Friend Shared Function GetOnlineServices(ByVal AccountId As Integer, ByVal OnlineServiceTypeCode As Integer, ByRef OnlineServicesRef As HelmObjectList(Of OnlineService)) As Result
        ' Adds one OnlineService, or a Domain for domain rows, to the caller's list for each
        ' reader row. The list is not cleared first, so repeated calls add to what is already
        ' there.
        Dim ResultRef As New Result
        'Connect to the database
        Dim ConnRef As New SqlConnection
        Dim ReaderRef As IDataReader = Nothing
        Dim OnlineServiceInnerRef As OnlineService = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOnlineServices", "Attempting to retrieve Online Services from the database.")
        'Connect to the database
        ConnRef.ConnectionString = HelmData.GetInstance.GetConnStr
        Try
            'Open the Connection
            ConnRef.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOnlineServices", String.Format("Executing stored procedure OnlineServicesGet with parameters (@AccountId: {0}, @OnlineServiceTypeCode: {1}).", AccountId, OnlineServiceTypeCode))
            Dim SPRETVALUE As Integer
            SPRETVALUE = Helm4DB.OnlineServicesGet(ConnRef, AccountId, OnlineServiceTypeCode, ReaderRef)
            If SPRETVALUE = 0 Then
                Dim IsDomain As Boolean
                While ReaderRef.Read
                    Dim InnerOnlineServiceId As Integer = CType(ReaderRef.Item("OnlineServiceId"), Integer)
                    Dim InnerOnlineServiceTypeCode As Integer = CType(ReaderRef.Item("OnlineServiceTypeCode"), Integer)
                    Dim InnerName As String = CType(ReaderRef.Item("Name"), String)
                    Dim InnerAccountId As Integer = CType(ReaderRef.Item("AccountId"), Integer)
                    Dim InnerPackageId As Integer = CType(ReaderRef.Item("PackageId"), Integer)
                    Dim InnerPlanTemplateId As Integer = CType(ReaderRef.Item("PlanTemplateId"), Integer)
                    Dim CreationDate As DateTime = New DateTime(CType(ReaderRef.Item("CreationDate"), Long), DateTimeKind.Utc)
                    Dim LastModifiedDate As DateTime = New DateTime(CType(ReaderRef.Item("LastModifiedDate"), Long), DateTimeKind.Utc)
                    OnlineServiceInnerRef = New OnlineService(InnerOnlineServiceId, InnerOnlineServiceTypeCode, InnerName, InnerAccountId, InnerPackageId, InnerPlanTemplateId, CreationDate, LastModifiedDate)
                    IsDomain = (OnlineServiceInnerRef.OnlineServiceType.Code = OnlineServiceType.Types.DOMAIN)
                    If IsDomain Then
                        OnlineServicesRef.Add(New Domain(OnlineServiceInnerRef))
                    Else
                        OnlineServicesRef.Add(OnlineServiceInnerRef)
                    End If
                End While
                ' The reader is closed after the last row, and Finally disposes it as well.
                ReaderRef.Close()
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOnlineServices", "The stored procedure OnlineServicesGet executed successfully.")
                ResultRef.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServicesGet")
            End If
        Catch ex As SqlException
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOnlineServices", "The stored procedure OnlineServicesGet failed with the following exceptions...")
            ResultRef.SetResponse(ResponseStatus.Fail, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServicesGet")
            Dim Sqle As SqlError
            For Each Sqle In ex.Errors
                Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOnlineServices", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", Sqle.Procedure, Sqle.Number, Sqle.Message))
            Next
            ' The account id is included in AdvancedErrors, so a failure can be traced to the
            ' account that was queried.
            ResultRef.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Online Services for Account (Account Id: {0}): {1}", AccountId, ex.StackTrace)
        Finally
            If Not ReaderRef Is Nothing Then
                ReaderRef.Dispose()
            End If
            If ConnRef.State = ConnectionState.Open Then
                ConnRef.Close()
                ConnRef.Dispose()
            End If
        End Try
        Return ResultRef
    End Function

    ''' <summary>
    ''' Chooses one service for a resource. The package resource is used when
    ''' PlanTemplateResourceRef is Nothing; otherwise the plan template resource is used. Preference
    ''' runs in this order: a preferred service on the primary service's server, any available
    ''' preferred service, the first service on the primary's server, then the resource's
    ''' Distribution rule. On the preferred and distribution paths, PrimaryServiceRef is set to the
    ''' choice when this resource is the primary resource. Returns Nothing when nothing can be
    ''' chosen.
    ''' </summary>
    Friend Shared Function SelectService(ByRef PlanTemplateResourceRef As PlanTemplateResource, ByRef PackageResourceRef As PackageResource, ByRef PreferredServicesRef As ServiceCollection, ByRef PrimaryServiceRef As Service, ByRef AvailableServersRef As List(Of Integer)) As Service
        Dim AllocatedService As Service = Nothing
        Dim AllocatedServiceBackup As ServiceBackup = Nothing
        Dim PreferredServiceFound As Boolean = False
        Dim LoadIndexSet As Boolean = False
        ' Hold, for the two lowest-value distributions, the lowest value seen so far (LoadIndex)
        ' and the value of the candidate being examined (LoadIndexCount).
        Dim LoadIndexCount As Double
        Dim LoadIndex As Double
        ' Holds a ServiceId in the count and load distributions, which is later given to Entry. In
        ' the random distribution it holds a list index, and during backup pruning an index into
        ' Backups.
        Dim ServiceIndex As Integer
        Dim ServicesRef As ServiceCollection = Nothing
        Dim DistributionPrimary As Boolean = False
        Dim ParentId As Integer
        Dim ResourceId As Integer
        Dim DistributionMethod As DistributionTypeEnum
        If PlanTemplateResourceRef Is Nothing Then
            ServicesRef = PackageResourceRef.Services
            DistributionPrimary = PackageResourceRef.IsDistributedToPrimaryResource
            ' The primary resource comes from the plan template above the package. When there is
            ' none, ParentId is VoidInteger, and the ResourceId = ParentId checks below decide
            ' whether this resource counts as the primary one.
            If PackageResourceRef.Parent.ParentPlan.ParentTemplate.PrimaryResource Is Nothing Then
                ParentId = Structures.VoidValue.VoidInteger
            Else
                ParentId = PackageResourceRef.Parent.ParentPlan.ParentTemplate.PrimaryResource.ResourceId
            End If
            ResourceId = PackageResourceRef.ResourceId
            DistributionMethod = PackageResourceRef.Distribution
        Else
            ServicesRef = PlanTemplateResourceRef.Services
            DistributionPrimary = PlanTemplateResourceRef.IsDistributedToPrimaryResource
            If PlanTemplateResourceRef.ParentTemplate.PrimaryResource Is Nothing Then
                ParentId = Structures.VoidValue.VoidInteger
            Else
                ParentId = PlanTemplateResourceRef.ParentTemplate.PrimaryResource.ResourceId
            End If
            ResourceId = PlanTemplateResourceRef.ResourceId
            DistributionMethod = PlanTemplateResourceRef.Distribution
        End If
        ' A resource with no services returns Nothing without touching PrimaryServiceRef.
        If ServicesRef.Count <> 0 Then
            If Not PreferredServicesRef Is Nothing Then
                If Not PrimaryServiceRef Is Nothing AndAlso DistributionPrimary = True Then
                    'STEP 1A: Try to select the preferred Service(s) that are from the same Server
                    For Each ServiceRef As Service In ServicesRef
                        ' Contains puts the preferred collection's matching service into
                        ' AllocatedService, so the checks below use that preferred entry rather
                        ' than ServiceRef.
                        If PreferredServicesRef.Contains(ServiceRef.ServiceId, AllocatedService) Then
                            'The Preferred Services Contain a Service for the current Resource
                            'Check if the Service server is available
                            If Server.CheckAvailability(AllocatedService.ParentServer.ServerId, AvailableServersRef) Then
                                ' A preferred service that is available but on another server does
                                ' not end this loop. The search continues, and the next step may
                                ' still pick it.
                                If AllocatedService.ServerId = PrimaryServiceRef.ServerId Then
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SelectService", "Successfully allocated the Service to the same Server as the Primary Service from the preferred Services.")
                                    PreferredServiceFound = True
                                    Exit For
                                End If
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SelectService", "Unable to allocate the Preferred Service as the target Server is offline.")
                                ' An offline preferred service ends the search at once. The result
                                ' is Nothing, and because the service is marked as found, the
                                ' fallback steps are skipped and this resource gets no service.
                                PreferredServiceFound = True
                                AllocatedService = Nothing
                                Exit For
                            End If
                        End If
                    Next
                End If
                If Not PreferredServiceFound Then
                    'STEP 1B: Check if the Servers match any other Distribution Primary Server
                    For Each ServiceRef As Service In ServicesRef
                        If PreferredServicesRef.Contains(ServiceRef.ServiceId, AllocatedService) Then
                            'The Preferred Services Contain a Service for the current Resource
                            'Check if the Service server is available
                            If Server.CheckAvailability(AllocatedService.ParentServer.ServerId, AvailableServersRef) Then
                                PreferredServiceFound = True
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SelectService", String.Format("Selected Service (Service Id: {0}, Name: {1}) using preferred Service Bias", AllocatedService.ServiceId, AllocatedService.FriendlyName))
                                Exit For
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SelectService", "Unable to allocate the Preferred Service as the target Server is offline.")
                                ' Unlike the previous step, the loop carries on after an offline
                                ' preferred service, so a later available preferred service can
                                ' still be chosen.
                                PreferredServiceFound = True
                                AllocatedService = Nothing
                            End If
                        End If
                    Next
                End If
                ' The primary is recorded from the preferred path before any fallback.
                ' PrimaryServiceRef is ByRef, so the caller and the later resources see the new
                ' value, which can be Nothing after an offline preferred service.
                If PreferredServiceFound AndAlso (ResourceId = ParentId) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SelectService", String.Format("Successfully allocated the Primary Service from Resource Id {0}.", ResourceId))
                    PrimaryServiceRef = AllocatedService
                End If
            End If
            If Not PreferredServiceFound Then
                'STEP 2: Try to select a Service to Resource that matches where the Primary Resource Service is
                If Not PrimaryServiceRef Is Nothing AndAlso DistributionPrimary = True Then
                    For Each ServiceRef As Service In ServicesRef
                        ' The first service that shares the primary's server wins. This path
                        ' neither sets PrimaryServiceRef nor prunes backups; both happen only
                        ' after a distribution choice.
                        If ServiceRef.ServerId = PrimaryServiceRef.ServerId Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SelectService", "Successfully allocated the Service to the same Server as the Primary Service from the Available Services.")
                            PreferredServiceFound = True
                            AllocatedService = ServiceRef
                            Exit For
                        End If
                    Next
                End If
                If Not PreferredServiceFound Then
                    'STEP 3: Try to select a Service to Resource based upon the Distribution
                    Select Case DistributionMethod
                        Case DistributionTypeEnum.LowestOnlineServiceCount
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SelectService", "Attempting to allocated Service based upon the Lowest Online Service Count.")
                            'Lowest Online Service Count allocation
                            For Each ServiceRef As Service In ServicesRef
                                If Server.CheckAvailability(ServiceRef.ParentServer.ServerId, AvailableServersRef) Then
                                    If LoadIndexSet Then
                                        LoadIndexCount = ServiceRef.OnlineServices.Count
                                        If LoadIndexCount < LoadIndex Then
                                            LoadIndex = LoadIndexCount
                                            ServiceIndex = ServiceRef.ServiceId
                                        End If
                                    Else
                                        LoadIndex = ServiceRef.OnlineServices.Count
                                        ServiceIndex = ServiceRef.ServiceId
                                        ' The first available service marks the search as found.
                                        ' If no server is available, the resource gets no service.
                                        PreferredServiceFound = True
                                        LoadIndexSet = True
                                    End If
                                End If
                            Next
                            If PreferredServiceFound Then
                                ' Entry is called with the ServiceId kept above, not with a
                                ' position in the collection.
                                AllocatedService = ServicesRef.Entry(ServiceIndex)
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SelectService", String.Format("Selected Service (Service Id: {0}, Name: {1}) using Online Service Count Bias", ServiceIndex, ServicesRef.Entry(ServiceIndex).FriendlyName))
                            End If
                        Case DistributionTypeEnum.Random
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SelectService", "Attempting to allocated Service based upon random distribution bias Count.")
                            ' Random allocation
                            Dim RandomNumberGenerator As New Random(DateTime.UtcNow.Millisecond)
                            ' Candidates are picked from a copy, so removing unavailable services
                            ' does not change ServicesRef.
                            Dim TempServices As New List(Of Service)(ServicesRef)
                            Do
                                ' Next(0, Count) returns 0 up to Count - 1; with three candidates
                                ' it yields 0, 1 or 2.
                                ServiceIndex = RandomNumberGenerator.Next(0, TempServices.Count)
                                AllocatedService = TempServices.Item(ServiceIndex)
                                If Server.CheckAvailability(AllocatedService.ParentServer.ServerId, AvailableServersRef) Then
                                    PreferredServiceFound = True
                                Else
                                    ' Each unavailable pick is removed, so the loop ends after at
                                    ' most as many tries as there are services.
                                    TempServices.Remove(AllocatedService)
                                    If TempServices.Count = 0 Then
                                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SelectService", String.Format("Attempted all Services for Resource Id {0} but all Services are unavailable for random distribution bias Count.", ResourceId))
                                        AllocatedService = Nothing
                                        Exit Do
                                    End If
                                End If
                            Loop Until PreferredServiceFound
                            If PreferredServiceFound Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SelectService", String.Format("Selected Service (Service Id: {0}, Name: {1}) using Random Bias", AllocatedService.ServiceId, AllocatedService.FriendlyName))
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SelectService", String.Format("Failed to select a Service using Random Bias from Resource Id {0}.", ResourceId))
                            End If
                        Case DistributionTypeEnum.LoadIndex
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SelectService", "Attempting to allocated Service based upon the Provider Load Index.")
                            'Lowest Provision Load Index allocation
                            For Each ServiceRef As Service In ServicesRef
                                If Server.CheckAvailability(ServiceRef.ParentServer.ServerId, AvailableServersRef) Then
                                    If LoadIndexSet Then
                                        LoadIndexCount = ServiceRef.CurrentLoad
                                        ' Uses the same strict less-than rule as the count
                                        ' distribution, comparing CurrentLoad instead of the
                                        ' number of online services.
                                        If LoadIndexCount < LoadIndex Then
                                            LoadIndex = LoadIndexCount
                                            ServiceIndex = ServiceRef.ServiceId
                                            PreferredServiceFound = True
                                        End If
                                    Else
                                        LoadIndex = ServiceRef.CurrentLoad
                                        ServiceIndex = ServiceRef.ServiceId
                                        PreferredServiceFound = True
                                        LoadIndexSet = True
                                    End If
                                End If
                            Next
                            If PreferredServiceFound Then
                                AllocatedService = ServicesRef.Entry(ServiceIndex)
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SelectService", String.Format("Selected Service (Service Id: {0}, Name: {1}) using Online Service Count Bias", ServiceIndex, ServicesRef.Entry(ServiceIndex).FriendlyName))
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SelectService", String.Format("Failed to allocate Service from the Resource Id {0}.", ResourceId))
                            End If
                    End Select
                    If PreferredServiceFound Then
                        If Not AllocatedService Is Nothing Then
                            'The Service will always be available if we get to here (otherwise the Service would be null)
                            'Backup Allocation
                            ServiceIndex = 0
                            ' Backups on unavailable servers are removed from the chosen service's
                            ' own Backups collection. The index only moves on when a backup is
                            ' kept, because Remove shifts the later entries down. Example: backups
                            ' A (up), B (down), C (up): index 0 keeps A, index 1 removes B, then C
                            ' moves to index 1 and is kept.
                            While (ServiceIndex < AllocatedService.Backups.Count)
                                AllocatedServiceBackup = AllocatedService.Backups(ServiceIndex)
                                If Server.CheckAvailability(AllocatedServiceBackup.ParentServer.ServerId, AvailableServersRef) Then
                                    ServiceIndex += 1
                                Else
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SelectService", String.Format("The Service Backup {0} on Server {1} is offline. The Service Backup will be excluded from Service selection.", AllocatedServiceBackup.Key, AllocatedServiceBackup.ParentServer.Key))
                                    AllocatedService.Backups.Remove(AllocatedServiceBackup)
                                End If
                            End While
                        End If
                        ' Set here only on the distribution path; the preferred path recorded the
                        ' primary earlier.
                        If ResourceId = ParentId Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SelectService", String.Format("Successfully allocated the Primary Service from Resource Id {0}.", ResourceId))
                            PrimaryServiceRef = AllocatedService
                        End If
                    End If
                End If
            End If
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SelectService", String.Format("Failed to allocate Service as the Resource Id {0} has no Services.", ResourceId))
        End If
        Return AllocatedService
    End Function

    'Select Services for Online Service creation
    Friend Shared Function SelectServices(ByRef PlanTemplateRef As PlanTemplate, ByRef PackageRef As Package, ByRef PreferredServicesRef As ServiceCollection, ByRef ExcludedResourcesRef As List(Of Integer), ByRef ChosenServicesRef As ServiceCollection) As Result
        ' Chooses one service for each plan template resource of a new online service, primary
        ' resource first, and adds each choice to ChosenServicesRef. A package resource with the
        ' same ProviderGuid replaces the template resource. Resources listed in
        ' ExcludedResourcesRef are removed beforehand. Selection stops at the first resource that
        ' gets no service, but the services chosen before it are kept, and the result is Success
        ' when at least one was chosen.
        Dim ResultRef As New Result

        Dim PlanTemplateResourceInnerRef As PlanTemplateResource = Nothing
        Dim PlanTemplateResourcesRef As PlanTemplateResourceCollection = Nothing
        Dim PackageResourceRef As PackageResource = Nothing
        Dim PackageResourcesRef As PackageResourceCollection = Nothing

        ' Holds the primary resource id, or VoidInteger when the template has no primary resource.
        Dim ReturnValue As Integer
        Dim ServiceRef As Service = Nothing
        Dim PrimaryServiceRef As Service = Nothing
        ' Stays empty. It is passed as the available-server list to every SelectService call.
        Dim ExcludedServices As New List(Of Integer)
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SelectServices", "Attempting to select Services for Online Service creation.")
        'STEP 1: Ensure we have resources
        If PlanTemplateRef.Resources.Count = 0 Then
            'There are no Resources
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SelectServices", String.Format("Unable to select Services as the Plan Template Id {0} does not contain any Resources.", PlanTemplateRef.PlanTemplateId))
            ResultRef.SetResponse(ResponseStatus.Fail, 66, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError")
        Else
            Try
                If PlanTemplateRef.PrimaryResource Is Nothing Then
                    ReturnValue = Structures.VoidValue.VoidInteger
                Else
                    ReturnValue = PlanTemplateRef.PrimaryResource.ResourceId
                End If

                If ReturnValue = Structures.VoidValue.VoidInteger Then
                    'Primary Resource does not exist
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SelectServices", "No Primary Resource was specified. Resources will be selected from the Plan Template.")
                    ' With no primary resource this is the template's own Resources collection, so
                    ' the exclusion step below removes entries from it directly.
                    PlanTemplateResourcesRef = PlanTemplateRef.Resources
                Else
                    'Create and sort the Plan Template Resources
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SelectServices", String.Format("The Primary Resource Id {0} was specified. Sorting Resources..", ReturnValue))
                    ' A new collection is built with the primary resource first, so its service is
                    ' chosen before the others and PrimaryServiceRef is already set when the other
                    ' resources look for the primary's server.
                    PlanTemplateResourcesRef = New PlanTemplateResourceCollection
                    PlanTemplateResourcesRef.Add(PlanTemplateRef.PrimaryResource)

                    'Add the remaining Resources
                    For Each PlanTemplateResourceRef As PlanTemplateResource In PlanTemplateRef.Resources
                        If Not PlanTemplateResourceRef.ResourceId = ReturnValue Then
                            PlanTemplateResourcesRef.Add(PlanTemplateResourceRef)
                        End If
                    Next
                End If
                If Not PackageRef Is Nothing Then
                    ' This is the package's own Resources collection, not a copy, so exclusions
                    ' remove entries from it.
                    PackageResourcesRef = PackageRef.Resources
                End If

                'STEP 2 Exclude Services
                If Not ExcludedResourcesRef Is Nothing Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SelectServices", "Attempting to excluded Resources from Service Selection...")
                    For Each ResourceId As Integer In ExcludedResourcesRef
                        ' Contains is given the template id and the excluded resource id, and
                        ' returns the matching resource so that it can be removed.
                        If PlanTemplateResourcesRef.Contains(PlanTemplateRef.PlanTemplateId, ResourceId, PlanTemplateResourceInnerRef) Then
                            'The Online Service should be using the excluded Resource
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SelectServices", String.Format("Excluding Plan Template Resource {0} from Service Selection.", PlanTemplateResourceInnerRef.Key))
                            PlanTemplateResourcesRef.Remove(PlanTemplateResourceInnerRef)
                        End If
                        If PackageResourcesRef IsNot Nothing AndAlso PackageResourcesRef.Contains(PackageRef.PackageId, ResourceId, PackageResourceRef) Then
                            'The Online Service should be using the excluded Resource
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SelectServices", String.Format("Excluding Package Resource {0} from Service Selection.", PackageResourceRef.Key))
                            PackageResourcesRef.Remove(PackageResourceRef)
                        End If
                    Next
                End If
                'We now have a list of Resources (can be done recursively)
                'STEP 2: Select a Service based upon the Distribution
                For Each PlanTemplateResourceRef As PlanTemplateResource In PlanTemplateResourcesRef
                    If Not PackageRef Is Nothing Then
                        ' Looked up by ProviderGuid for each template resource. When PackageRef is
                        ' Nothing, PackageResourceRef stays Nothing and the template resource is
                        ' used.
                        PackageResourceRef = PackageResourcesRef.GetByGuid(PlanTemplateResourceRef.ProviderGuid)
                    End If
                    If PackageResourceRef Is Nothing Then
                        ' PrimaryServiceRef is passed by reference. The primary resource's
                        ' selection, which runs first, fills it for the resources after it.
                        ServiceRef = SelectService(PlanTemplateResourceRef, Nothing, PreferredServicesRef, PrimaryServiceRef, ExcludedServices)
                    Else
                        ServiceRef = SelectService(Nothing, PackageResourceRef, PreferredServicesRef, PrimaryServiceRef, ExcludedServices)
                    End If

                    If ServiceRef Is Nothing Then
                        'Not allocated
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SelectServices", String.Format("Failed to allocate Service from the Resource Id {0}.", PlanTemplateResourceRef.ResourceId))
                        ' Leaving the loop here keeps the services already chosen in
                        ' ChosenServicesRef.
                        Exit For
                    Else
                        ChosenServicesRef.Add(ServiceRef)
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SelectServices", String.Format("Selected Service (Service Id: {0}, Name: {1}) using Provider Load Index Bias.", ServiceRef.ServiceId, ServiceRef.FriendlyName))
                    End If
                Next
                ' One chosen service is enough for success, so a selection that stopped early
                ' still reports Success.
                If ChosenServicesRef.Count <> 0 Then
                    'STEP x: Send Notification - success
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SelectServices", "Successfully selected Services for Online Service creation.")
                    ResultRef.SetResponse(ResponseStatus.Success, 43, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess")
                Else
                    'STEP x: Send Notification.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SelectServices", "Failed to select Services for Online Service creation.")
                    ResultRef.SetResponse(ResponseStatus.Fail, 55, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError")
                End If
            Catch ex As Exception
                'WE QUICK ABORT HERE
                Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SelectServices", String.Format("The exception {0} occurred while attempting to select Services for Online Service creation.", ex.Message))
                ResultRef.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ResultRef.AdvancedErrors = String.Format("The following exception occurred while attempting to select Service for Online Service creation: {0}.", ex.StackTrace)
                ' Chosen services are cleared on an exception, so this path never returns a
                ' partial selection.
                ChosenServicesRef.Clear()
            End Try
        End If
        Return ResultRef
    End Function

    'Update the Online Service Bandwidth
    Friend Shared Function UpdateBandwidthUsage(ByRef OnlineServiceRef As OnlineService, ByVal StartDate As DateTime, ByVal EndDate As DateTime, ByVal UpdateHierarchy As Boolean) As Result
        ' Recomputes bandwidth limit usage for an online service between StartDate and EndDate. It
        ' first sets MaxBandwidth to zero for services that do not collect bandwidth, and seeds a
        ' total for each service's online service type. It then sets each provider's MaxBandwidth
        ' from OnlineServiceTotalBandwidthGet. Last, it writes the per-type sums to MaxBandwidth
        ' limits keyed by an empty guid, and the grand total to MaxTotalBandwidth. A failed
        ' SetUsage skips the stages after it.
        Dim ResultRef As New Result
        'Connect to the database
        Dim ConnRef As New SqlConnection
        Dim ReaderRef As IDataReader = Nothing
        Dim LimitRef As OnlineServiceLimit = Nothing
        Dim SuccessFlag As Boolean = True
        Dim ReturnValue As Integer
        Dim InnerResultRef As Result = Nothing
        Dim BandwidthData As Long
        Dim TotalBandwidth As Long
        ' Maps an online service type code to the bandwidth summed for it. Every type must be
        ' seeded in the first loop, because the row loop adds through the indexer, which throws
        ' KeyNotFoundException for a missing key.
        Dim TotalBandwidthCount As New Dictionary(Of Integer, Long)
        Try
            'Set the values to zero
            For Each OnlineServiceServiceRef As OnlineServiceService In OnlineServiceRef.Services
                If Not OnlineServiceServiceRef.IsBandwidthCollected Then
                    'Update Total Online Service Bandwidth to Zero
                    LimitRef = OnlineServiceRef.GetLimit("MaxBandwidth", OnlineServiceServiceRef.ProviderGuid, OnlineServiceServiceRef.ProviderTypeCode)
                    If Not LimitRef Is Nothing Then
                        InnerResultRef = LimitRef.SetUsage(0, LimitActionType.Set, UpdateHierarchy)
                        If InnerResultRef.Status = ResponseStatus.Fail Then
                            ResultRef.AppendChild(InnerResultRef)
                            SuccessFlag = False
                            ' Stops zeroing at the first failed SetUsage. SuccessFlag False then
                            ' skips the database read entirely.
                            Exit For
                        End If
                    End If
                End If
                If Not TotalBandwidthCount.ContainsKey(OnlineServiceServiceRef.OnlineServiceType.Code) Then
                    TotalBandwidthCount.Add(OnlineServiceServiceRef.OnlineServiceType.Code, 0)
                End If
            Next
            'Total Up the Bandwidth
            If SuccessFlag Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateBandwidthUsage", "Attempting to retrieve Online Service Bandwidth from the database.")
                'Connect to the database
                ConnRef.ConnectionString = HelmData.GetInstance.GetConnStr
                'Open the Connection
                ConnRef.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateBandwidthUsage", String.Format("Executing stored procedure OnlineServiceTotalBandwidthGet with parameters (@StartDate: {0}, @EndDate: {1}, @OnlineServiceId: {2}).", StartDate, EndDate, OnlineServiceRef.OnlineServiceId))
                ' Dates are passed as tick counts, the same form this class uses for every stored
                ' date.
                ReturnValue = Helm4DB.OnlineServiceTotalBandwidthGet(ConnRef, StartDate.Ticks, EndDate.Ticks, OnlineServiceRef.OnlineServiceId, ReaderRef)
                If ReturnValue = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateBandwidthUsage", "The stored procedure OnlineServiceTotalBandwidthGet executed successfully.")
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateBandwidthUsage", "Setting the Online Service bandwidth usage figures.")
                    While ReaderRef.Read
                        Try
                            'Update Total Online Service Bandwidth
                            LimitRef = OnlineServiceRef.GetLimit("MaxBandwidth", CType(ReaderRef.Item("ProviderGuid"), Guid), CType(ReaderRef.Item("ProviderTypeCode"), Integer))
                            If Not LimitRef Is Nothing Then
                                ' A limit with zero usage is flagged IsNew and any other limit
                                ' IsDirty, before SetUsage is called.
                                If LimitRef.Usage = 0 Then
                                    LimitRef.IsNew = True
                                Else
                                    LimitRef.IsDirty = True
                                End If
                                'Update the Total
                                Select Case CType(SystemSetting.GetConfigurationSetting("System", "BandwidthBytesInOut", "2"), BandwidthBytesInOutEnum)
                                    ' The BandwidthBytesInOut setting, read for every row with '2'
                                    ' as its default, chooses which column counts: inbound,
                                    ' outbound or the combined total.
                                    Case BandwidthBytesInOutEnum.[In]
                                        BandwidthData = CType(ReaderRef.Item("TotalBandwidthIn"), Long)
                                    Case BandwidthBytesInOutEnum.[Out]
                                        BandwidthData = CType(ReaderRef.Item("TotalBandwidthOut"), Long)
                                    Case BandwidthBytesInOutEnum.Total
                                        BandwidthData = CType(ReaderRef.Item("TotalBandwidth"), Long)
                                End Select
                                ' Only values that were set successfully are added to the totals.
                                ' Example: rows of 100 and 50 for two providers of the same type
                                ' give that type 150, and TotalBandwidth becomes 150.
                                InnerResultRef = LimitRef.SetUsage(BandwidthData, LimitActionType.Set, UpdateHierarchy)
                                If InnerResultRef.Status = ResponseStatus.Success Then
                                    TotalBandwidth += BandwidthData
                                    'Update the Service Type Total Bandwidth
                                    TotalBandwidthCount(LimitRef.OnlineServiceType.Code) += BandwidthData
                                Else
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateBandwidthUsage", String.Format("Failed to update the Limit {0} for the Online Service bandwidth usage figures.", LimitRef.Name))
                                    SuccessFlag = False
                                    ResultRef.AppendChild(InnerResultRef)
                                End If
                            End If
                        Catch ex As Exception
                            'WE QUICK ABORT HERE
                            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateBandwidthUsage", String.Format("The exception {0} occurred while attempting to update Bandwidth Usage.", ex.Message))
                            ' A failure in one row, including a missing type key, ends the row
                            ' loop. Rows already handled keep their new usage.
                            ResultRef.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                            ResultRef.AdvancedErrors = String.Format("The following exception occurred while attempting to update Bandwidth Usage: {0}", ex.StackTrace)
                            SuccessFlag = False
                            Exit While
                        End Try
                    End While
                    'Update the total Online Service Service Type Bandwidth
                    If SuccessFlag = True Then
                        For Each ServiceTypeTotal As KeyValuePair(Of Integer, Long) In TotalBandwidthCount
                            ' The per-type limit is looked up with Guid.Empty, provider type 0 and
                            ' the type code, which keeps it apart from the provider-specific
                            ' MaxBandwidth limits.
                            LimitRef = OnlineServiceRef.GetLimit("MaxBandwidth", Guid.Empty, 0, ServiceTypeTotal.Key)
                            If Not LimitRef Is Nothing Then
                                InnerResultRef = LimitRef.SetUsage(ServiceTypeTotal.Value, LimitActionType.Set, UpdateHierarchy)
                                If InnerResultRef.Status = ResponseStatus.Fail Then
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateBandwidthUsage", String.Format("Failed to update the Limit {0} for the Online Service type {1} total bandwidth usage figures.", LimitRef.Name, ServiceTypeTotal.Key))
                                    SuccessFlag = False
                                    ResultRef.AppendChild(InnerResultRef)
                                    Exit For
                                End If
                            End If
                        Next
                        'Update the total Online Service Bandwidth
                        If SuccessFlag = True Then
                            ' The grand-total limit uses Guid.Empty and zero for both codes.
                            LimitRef = OnlineServiceRef.GetLimit("MaxTotalBandwidth", Guid.Empty, 0, 0)
                            If Not LimitRef Is Nothing Then
                                InnerResultRef = LimitRef.SetUsage(TotalBandwidth, LimitActionType.Set, UpdateHierarchy)
                                If InnerResultRef.Status = ResponseStatus.Fail Then
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateBandwidthUsage", String.Format("Failed to update the Limit {0} for the Online Service total bandwidth usage figures.", LimitRef.Name))
                                    SuccessFlag = False
                                    ResultRef.AppendChild(InnerResultRef)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            If SuccessFlag = True Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateBandwidthUsage", String.Format("Successfully updated the Bandwidth Usage for Online Service Id {0}.", OnlineServiceRef.OnlineServiceId))
                'Send Notification
                ResultRef.SetResponse(ResponseStatus.Success, 52, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess", String.Format("domainname={0}", OnlineServiceRef.Name))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateBandwidthUsage", String.Format("Failed to update the Bandwidth Usage for Online Service Id {0}.", OnlineServiceRef.OnlineServiceId))
                'Send Notification
                ResultRef.SetResponse(ResponseStatus.Fail, 57, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", String.Format("domainname={0}", OnlineServiceRef.Name))
            End If
        Catch ex As SqlException
            ' Only SqlException is caught here. Any other exception raised outside the row loop
            ' reaches the caller, after Finally has closed the connection.
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateBandwidthUsage", "The stored procedure OnlineServiceTotalBandwidthGet failed with the following exceptions...")
            ResultRef.SetResponse(ResponseStatus.Fail, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceTotalBandwidthGet")
            Dim Sqle As SqlError
            For Each Sqle In ex.Errors
                Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateBandwidthUsage", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", Sqle.Procedure, Sqle.Number, Sqle.Message))
            Next
            ResultRef.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve the Total Bandwidth for an Online Service: {0}", ex.StackTrace)
        Finally
            If Not ReaderRef Is Nothing Then
                ReaderRef.Dispose()
            End If
            If ConnRef.State = ConnectionState.Open Then
                ConnRef.Close()
                ConnRef.Dispose()
            End If
        End Try
        Return ResultRef
    End Function

    'Save the Online Service Bandwidth to the Database
    Private Shared Function UpdateBandwidth(ByVal RetrievalDate As Long, ByVal OnlineServiceId As Integer, ByVal ServiceId As Integer, ByVal PackageId As Integer, ByVal BytesIn As Long, ByVal BytesOut As Long) As Result
        ' Writes one day's byte counts for one service of an online service through
        ' BandwidthUpdate, with the current UTC time in ticks as the last-modified value. A
        ' failure comes back as a Fail result, which GetBandWidth uses to stop writing that
        ' service's data.
        Dim ResultRef As New Result
        Dim ConnRef As New SqlConnection
        Dim ReturnValue As Integer
        Dim LastModifiedDate As DateTime = DateTime.UtcNow
        Dim Parameters As New StringBuilder
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateBandwidth", "Attempting to save Bandwidth data to the database.")
        'Connect to the database
        ConnRef.ConnectionString = HelmData.GetInstance.GetConnStr
        Try
            ' Parameters only feeds the debug log line. The stored procedure receives the values
            ' as separate arguments.
            Parameters.AppendFormat("(@RetrievalDate: {0}, @OnlineServiceID: {1}, ", RetrievalDate, OnlineServiceId)
            Parameters.AppendFormat("@ServiceId: {0}, @PackageId: {1}, ", ServiceId, PackageId)
            Parameters.AppendFormat("@BytesIn: {0}, @BytesOut: {1}, ", BytesIn, BytesOut)
            Parameters.AppendFormat("@LastModifiedDate : {0})", LastModifiedDate.Ticks)
            'Open the Connection
            ConnRef.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateBandwidth", String.Format("Executing stored procedure BandwidthUpdate with parameters {0}.", Parameters.ToString))
            ReturnValue = Helm4DB.BandwidthUpdate(ConnRef, RetrievalDate, OnlineServiceId, ServiceId, PackageId, BytesIn, BytesOut, LastModifiedDate.Ticks, Nothing)
            If ReturnValue = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateBandwidth", "The stored procedure BandwidthUpdate executed successfully.")
                ResultRef.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=BandwidthUpdate")
            End If
        Catch ex As SqlException
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateBandwidth", "The stored procedure BandwidthUpdate failed with the following exceptions...")
            ResultRef.SetResponse(ResponseStatus.Fail, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=BandwidthUpdate")
            Dim Sqle As SqlError
            For Each Sqle In ex.Errors
                Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateBandwidth", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", Sqle.Procedure, Sqle.Number, Sqle.Message))
            Next
            ResultRef.AdvancedErrors = String.Format("An exception occurred while attempting to update Online Service Bandwidth: {0}", ex.StackTrace)
        Finally
            If ConnRef.State = ConnectionState.Open Then
                ConnRef.Close()
                ConnRef.Dispose()
            End If
        End Try
        Return ResultRef
    End Function

    'Get the Online Service bandwidth for the required period and save the data in the database
    Friend Shared Function GetBandWidth(ByRef OnlineServiceRef As OnlineService, ByRef TasksRef As TaskCollection) As Result
        ' Collects bandwidth in real time. It runs the broker tasks, stores each service's
        ' reported usage as one row per date, then recomputes usage limits over the configured
        ' window. Each successful task result must carry XML with //bandwidths/bandwidth elements
        ' that have date, bytesin and bytesout attributes. Its key must hold the ServiceId after
        ' the first '|' of the part after ':'. Failed task results and failed writes set
        ' BandwidthHasError but still let the recomputation run.
        Dim FinalResultRef As New Result
        Dim InnerResultRef As Result = Nothing
        Dim LimitResultRef As Result = Nothing
        ' Stays True through the collection loop. Only a failed usage recomputation sets it to
        ' False.
        Dim ExecuteFlag As Boolean = True
        Dim BandwidthXmlRef As XmlDocument = Nothing
        Dim BytesIn As Long
        Dim BytesOut As Long
        Dim TodayDate As Long
        Dim UpdateResultRef As Result = Nothing
        Dim BandwidthHasError As Boolean
        Dim ServiceKey() As String
        Dim CurrentDate As DateTime = DateTime.UtcNow
        ' Today at 23:59:59 UTC. Both calculation windows end at this time.
        Dim EndDate As DateTime = CurrentDate.Date + New TimeSpan(23, 59, 59)
        Dim ServiceId As Integer = 0
        Dim ServiceKeyValues() As String
        BytesIn = 0
        BytesOut = 0
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandwidth", "Attempting to retrieve Online Service Bandwidth in real time.")
        Try
            'Execute the Broker Tasks
            LimitResultRef = CoreEngine.GetInstance.ExecuteBrokerTasks(TasksRef)
            LimitResultRef.ResetPointers()
            'Check if we have only one Task
            If TasksRef.Count = 1 Then
                InnerResultRef = LimitResultRef
            Else
                InnerResultRef = LimitResultRef.NextChild
            End If
            BandwidthHasError = False
            Do
                If Not InnerResultRef Is Nothing Then
                    If InnerResultRef.Status = ResponseStatus.Success Then
                        BandwidthXmlRef = InnerResultRef.GetXml
                        If Not BandwidthXmlRef Is Nothing Then
                            ' Example: key 'x:7|42' splits into 'x' and '7|42', and the ServiceId
                            ' is 42. A key with no ':' or no '|' throws IndexOutOfRangeException,
                            ' which the outer Catch handles.
                            ServiceKey = InnerResultRef.Key.Split(New Char() {":"c})
                            'We need to get the Service Id
                            ServiceKeyValues = ServiceKey(1).Split(New Char() {"|"c})
                            ServiceId = Integer.Parse(ServiceKeyValues(1))
                            ' -1 marks that no date has been read yet, so the first node starts a
                            ' group without writing anything.
                            TodayDate = -1
                            BytesIn = 0
                            BytesOut = 0
                            Dim Navigator As XPathNavigator = BandwidthXmlRef.CreateNavigator()
                            Dim Expression As XPathExpression = Navigator.Compile("//bandwidths/bandwidth")
                            ' Sorting by numeric date puts equal dates next to each other, so one
                            ' pass can sum each day before writing it.
                            Expression.AddSort("date", XmlSortOrder.Ascending, XmlCaseOrder.None, "", XmlDataType.Number)
                            Dim Nodes As XPathNodeIterator = Navigator.Select(Expression)
                            Dim RollBackFailedFlag As Boolean = False
                            While Nodes.MoveNext
                                ' A change of date closes the previous group. Example: nodes dated
                                ' 100, 100 and 200 with bytesin 5, 7 and 3 write (100, 12) when
                                ' 200 arrives and (200, 3) after the loop.
                                If Not TodayDate = Long.Parse(Nodes.Current.GetAttribute("date", "")) Then
                                    'NEW RECORD!
                                    If Not TodayDate = -1 Then
                                        'Save the last bandwidth values
                                        UpdateResultRef = UpdateBandwidth(TodayDate, OnlineServiceRef.OnlineServiceId, ServiceId, OnlineServiceRef.PackageId, BytesIn, BytesOut)
                                        If UpdateResultRef.Status = ResponseStatus.Fail Then
                                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandwidth", String.Format("Failed to update the Bandwidth for Service Id {0}.", InnerResultRef.Key))
                                            ' The whole broker result is attached here, not only
                                            ' this task's result.
                                            FinalResultRef.AppendChild(LimitResultRef)
                                            RollBackFailedFlag = True
                                            BandwidthHasError = True
                                            ' Stops writing this service's data. The remaining
                                            ' task results are still processed.
                                            Exit While
                                        End If
                                        'Reset Values
                                        BytesIn = 0
                                        BytesOut = 0
                                    End If
                                    'Set Date
                                    TodayDate = Long.Parse(Nodes.Current.GetAttribute("date", ""))
                                End If

                                'Add to daily Bandwidth
                                BytesIn += Long.Parse(Nodes.Current.GetAttribute("bytesin", ""))
                                BytesOut += Long.Parse(Nodes.Current.GetAttribute("bytesout", ""))
                            End While
                            ' The last group is written after the loop unless a write has already
                            ' failed.
                            If RollBackFailedFlag = False Then
                                'Save the last bandwidth values
                                If Not TodayDate = -1 Then
                                    UpdateResultRef = UpdateBandwidth(TodayDate, OnlineServiceRef.OnlineServiceId, ServiceId, OnlineServiceRef.PackageId, BytesIn, BytesOut)
                                    If UpdateResultRef.Status = ResponseStatus.Fail Then
                                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandwidth", String.Format("Failed to update the Bandwidth for Service Id {0}.", InnerResultRef.Key))
                                        FinalResultRef.AppendChild(LimitResultRef)
                                        RollBackFailedFlag = True
                                        BandwidthHasError = True
                                    End If
                                End If
                            End If
                        End If
                    Else
                        'Desired bandwidth cannot be retrieved since some servers where unavailable
                        Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandwidth", String.Format("Failed to retrieve the Bandwidth data for Online Service Id {0}, Key={1}, Error: {2}", OnlineServiceRef.OnlineServiceId, InnerResultRef.Key, InnerResultRef.AdvancedErrors))
                        FinalResultRef.AppendChild(LimitResultRef)
                        BandwidthHasError = True
                    End If
                End If
                InnerResultRef = LimitResultRef.NextChild
            Loop Until InnerResultRef Is Nothing
            If ExecuteFlag Then
                'Save Total Bandwidth to the parent Online Service
                Dim BytesCollectionCycle As BandwidthCalculationEnum = CType(SystemSetting.GetConfigurationSetting("system", "BandwidthCalculation", CType(BandwidthCalculationEnum.Rolling30DayPeriod, Byte)), BandwidthCalculationEnum)
                Select Case BytesCollectionCycle
                    Case BandwidthCalculationEnum.Rolling30DayPeriod
                        'Get data for the last 30 days (in our instance, we use the midnight last collection date minus 30 days
                        LimitResultRef = UpdateBandwidthUsage(OnlineServiceRef, EndDate.AddDays(-30), EndDate, True)
                    Case BandwidthCalculationEnum.MonthToDate
                        'Get data for the current month (we'll roll up the sum for the account during weekly collection)
                        LimitResultRef = UpdateBandwidthUsage(OnlineServiceRef, New DateTime(EndDate.Year, EndDate.Month, 1, 0, 0, 0), EndDate, True)
                End Select
                If LimitResultRef.Status = ResponseStatus.Fail Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandwidth", String.Format("Failed to update the Bandwidth usage figures for Online Service Id {0}.", OnlineServiceRef.OnlineServiceId))
                    FinalResultRef.AppendChild(LimitResultRef)
                    ExecuteFlag = False
                End If
            End If
            'STEP x: Send Notification Message
            If ExecuteFlag Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandwidth", String.Format("Successfully retrieved the Bandwidth data for Online Service Id {0}.", OnlineServiceRef.OnlineServiceId))
                FinalResultRef.SetResponse(ResponseStatus.Success, 51, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess", String.Format("domainname={0}", OnlineServiceRef.Name))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandwidth", String.Format("Failed to retrieve the Bandwidth data for Online Service Id {0}.", OnlineServiceRef.OnlineServiceId))
                FinalResultRef.SetResponse(ResponseStatus.Fail, 56, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", String.Format("domainname={0}", OnlineServiceRef.Name))
            End If
            ' A failed broker result or daily write overrides a success response, so the call reports failure
            ' even when the usage update succeeded.
            If BandwidthHasError Then
                'Desired bandwidth cannot be retrieved since some servers where unavailable
                FinalResultRef.SetResponse(ResponseStatus.Fail, 56, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", String.Format("domainname={0}", OnlineServiceRef.Name))
            End If
        Catch ex As Exception
            'WE QUICK ABORT HERE
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandwidth", String.Format("The exception {0} occurred while attempting to retrieve the Bandwidth for an Online Service.", ex.Message))
            FinalResultRef.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            FinalResultRef.AdvancedErrors = String.Format("The following exception occurred while attempting to retrieve the Bandwidth for an Online Service: {0}.", ex.StackTrace)
        End Try
        Return FinalResultRef
    End Function

    'Get Online Service Bandwidth
    Friend Shared Function GetBandWidth(ByVal StartDate As DateTime, ByVal EndDate As DateTime, ByVal OnlineServiceId As Integer, ByVal ProviderTypeCode As Integer, ByVal OnlineServiceTypeCode As Integer, ByRef BandWidthDocumentRef As XmlDocument) As Result
        ' Returns stored daily bandwidth as XML in the caller's document: a bandwidths element
        ' holding one bandwidth element per row, with date, serviceid, bytes_in and bytes_out
        ' attributes. Dates go in and come out as tick counts. The element is appended only when
        ' the stored procedure returns 0.
        Dim ResultRef As New Result
        'Connect to the database
        Dim ConnRef As New SqlConnection
        Dim ReaderRef As IDataReader = Nothing
        Dim ReturnValue As Integer
        Dim BandwidthsRef As XmlElement = Nothing
        Dim BandwidthRef As XmlElement = Nothing
        Dim BandwidthAttributeRef As XmlAttribute = Nothing
        Dim Parameters As New StringBuilder
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", "Attempting to retrieve Online Service Bandwidth from the database.")
        'Connect to the database
        ConnRef.ConnectionString = HelmData.GetInstance.GetConnStr
        Try
            BandwidthsRef = BandWidthDocumentRef.CreateElement("bandwidths")

            ' Parameters is used only for the debug log line.
            Parameters.AppendFormat("(@StartDate: {0}, @EndDate: {1}, ", StartDate.Ticks, EndDate.Ticks)
            Parameters.AppendFormat("@OnlineServiceId: {0}, @ProviderType: {1})", OnlineServiceId, ProviderTypeCode)
            Parameters.AppendFormat("@OnlineServiceTypeCode: {0})", OnlineServiceTypeCode)
            'Open the Connection
            ConnRef.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", String.Format("Executing stored procedure OnlineServiceBandwidthGet with parameters {0}.", Parameters.ToString))
            ReturnValue = Helm4DB.OnlineServiceBandwidthGet(ConnRef, StartDate.Ticks, EndDate.Ticks, OnlineServiceId, ProviderTypeCode, OnlineServiceTypeCode, ReaderRef)
            If ReturnValue = 0 Then
                While ReaderRef.Read
                    BandwidthRef = BandWidthDocumentRef.CreateElement("bandwidth")

                    BandwidthAttributeRef = BandWidthDocumentRef.CreateAttribute("date")
                    BandwidthAttributeRef.Value = CType(ReaderRef.Item("RetrievalDate"), Long).ToString
                    BandwidthRef.Attributes.Append(BandwidthAttributeRef)

                    BandwidthAttributeRef = BandWidthDocumentRef.CreateAttribute("serviceid")
                    BandwidthAttributeRef.Value = CType(ReaderRef.Item("ServiceId"), Integer).ToString
                    BandwidthRef.Attributes.Append(BandwidthAttributeRef)

                    BandwidthAttributeRef = BandWidthDocumentRef.CreateAttribute("bytes_in")
                    BandwidthAttributeRef.Value = CType(ReaderRef.Item("BytesIn"), Long).ToString
                    BandwidthRef.Attributes.Append(BandwidthAttributeRef)

                    BandwidthAttributeRef = BandWidthDocumentRef.CreateAttribute("bytes_out")
                    BandwidthAttributeRef.Value = CType(ReaderRef.Item("BytesOut"), Long).ToString
                    BandwidthRef.Attributes.Append(BandwidthAttributeRef)

                    BandwidthsRef.AppendChild(BandwidthRef)
                End While
                ' An XmlDocument accepts only one document element, so BandWidthDocumentRef must
                ' not have one already. Otherwise AppendChild throws InvalidOperationException,
                ' and since only SqlException is caught, it reaches the caller.
                BandWidthDocumentRef.AppendChild(BandwidthsRef)
                ReaderRef.Close()
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", "The stored procedure OnlineServiceBandwidthGet executed successfully.")
                ResultRef.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceBandwidthGet")
            End If
        Catch ex As SqlException
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", "The stored procedure OnlineServiceBandwidthGet failed with the following exceptions...")
            ResultRef.SetResponse(ResponseStatus.Fail, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceBandwidthGet")
            Dim Sqle As SqlError
            For Each Sqle In ex.Errors
                Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", Sqle.Procedure, Sqle.Number, Sqle.Message))
            Next
            ResultRef.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve the Bandwidth for an Online Service: {0}", ex.StackTrace)
        Finally
            If Not ReaderRef Is Nothing Then
                ReaderRef.Dispose()
            End If
            If ConnRef.State = ConnectionState.Open Then
                ConnRef.Close()
                ConnRef.Dispose()
            End If
        End Try
        Return ResultRef
    End Function

    Friend Shared Function GetDiskspace(ByVal StartDate As DateTime, ByVal EndDate As DateTime, ByVal OnlineServiceId As Integer, ByVal ProviderTypeCode As Integer, ByVal OnlineServiceTypeCode As Integer, ByRef DiskspaceDocumentRef As XmlDocument) As Result
        ' Same shape as the bandwidth query: a diskspace element holding one diskspace_usage
        ' element per row, with date, serviceid and used_bytes attributes, appended to the
        ' caller's document.
        Dim ResultRef As New Result
        'Connect to the database
        Dim ConnRef As New SqlConnection
        Dim ReaderRef As IDataReader = Nothing
        Dim ReturnValue As Integer
        Dim DiskspacesRef As XmlElement = Nothing
        Dim DiskspaceRef As XmlElement = Nothing
        Dim DiskspaceAttributeRef As XmlAttribute = Nothing
        Dim Parameters As New StringBuilder
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", "Attempting to retrieve Online Service Diskspace usage from the database.")
        'Connect to the database
        ConnRef.ConnectionString = HelmData.GetInstance.GetConnStr
        Try
            DiskspacesRef = DiskspaceDocumentRef.CreateElement("diskspace")
            'Open the Connection
            ConnRef.Open()
            Parameters.AppendFormat("(@StartDate: {0}, @EndDate: {1}, ", StartDate.Ticks, EndDate.Ticks)
            Parameters.AppendFormat("@OnlineServiceId: {0}, @ProviderType: {1})", OnlineServiceId, ProviderTypeCode)
            Parameters.AppendFormat("@OnlineServiceTypeCode: {0})", OnlineServiceTypeCode)
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", String.Format("Executing stored procedure OnlineServiceDiskspaceGet with parameters {0}.", Parameters.ToString))
            ' The wrapper is given OnlineServiceTypeCode before ProviderTypeCode, the reverse of
            ' this method's own parameter order.
            ReturnValue = Helm4DB.OnlineServiceDiskspaceGet(ConnRef, StartDate.Ticks, EndDate.Ticks, OnlineServiceId, OnlineServiceTypeCode, ProviderTypeCode, ReaderRef)
            If ReturnValue = 0 Then
                While ReaderRef.Read
                    DiskspaceRef = DiskspaceDocumentRef.CreateElement("diskspace_usage")

                    DiskspaceAttributeRef = DiskspaceDocumentRef.CreateAttribute("date")
                    DiskspaceAttributeRef.Value = CType(ReaderRef.Item("RetrievalDate"), Long).ToString
                    DiskspaceRef.Attributes.Append(DiskspaceAttributeRef)

                    DiskspaceAttributeRef = DiskspaceDocumentRef.CreateAttribute("serviceid")
                    DiskspaceAttributeRef.Value = CType(ReaderRef.Item("ServiceId"), Integer).ToString
                    DiskspaceRef.Attributes.Append(DiskspaceAttributeRef)

                    DiskspaceAttributeRef = DiskspaceDocumentRef.CreateAttribute("used_bytes")
                    DiskspaceAttributeRef.Value = CType(ReaderRef.Item("BytesUsed"), Long).ToString
                    DiskspaceRef.Attributes.Append(DiskspaceAttributeRef)

                    DiskspacesRef.AppendChild(DiskspaceRef)
                End While
                ' As with bandwidth, the document must not already have a document element.
                DiskspaceDocumentRef.AppendChild(DiskspacesRef)
                ReaderRef.Close()
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", "The stored procedure OnlineServiceDiskspaceGet executed successfully.")
                ResultRef.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceDiskspaceGet")
            End If
        Catch ex As SqlException
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", "The stored procedure OnlineServiceDiskspaceGet failed with the following exceptions...")
            ResultRef.SetResponse(ResponseStatus.Fail, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceDiskspaceGet")
            Dim Sqle As SqlError
            For Each Sqle In ex.Errors
                Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", Sqle.Procedure, Sqle.Number, Sqle.Message))
            Next
            ResultRef.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve the Diskspace usage for an Online Service: {0}", ex.StackTrace)
        Finally
            If Not ReaderRef Is Nothing Then
                ReaderRef.Dispose()
            End If
            If ConnRef.State = ConnectionState.Open Then
                ConnRef.Close()
                ConnRef.Dispose()
            End If
        End Try
        Return ResultRef
    End Function

    'Save the Online Service
    Friend Shared Function Save(ByRef OnlineServiceRef As OnlineService) As Result
        ' Inserts a new online service through OnlineServiceAdd, or updates a dirty one through
        ' OnlineServiceUpdate. An object that is neither new nor dirty makes no database call. On
        ' success, IsNew and IsDirty are cleared and the id is returned as the result integer.
        Dim ResultRef As New Result
        Dim ConnRef As New SqlConnection
        Dim ReturnValue As Integer
        Dim OnlineServiceId As Integer
        Dim Parameters As New StringBuilder
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save Online Service data to the database.")
        If OnlineServiceRef.IsNew Then
            'Connect to the database
            ConnRef.ConnectionString = HelmData.GetInstance.GetConnStr
            Try
                Parameters.AppendFormat("(@OnlineServiceTypeCode: {0}, @Name: {1}, ", OnlineServiceRef.OnlineServiceType.Code, OnlineServiceRef.Name)
                Parameters.AppendFormat("@AccountId: {0}, @PackageId: {1}, ", OnlineServiceRef.AccountId, OnlineServiceRef.PackageId)
                Parameters.AppendFormat("@PlanTemplateId : {0}, @CreationDate: {1})", OnlineServiceRef.PlanTemplateId, OnlineServiceRef.CreationDateUTC.Ticks)
                'Open the Connection
                ConnRef.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure OnlineServiceAdd with parameters {0}.", Parameters.ToString))
                ' The new id comes back in the local OnlineServiceId and is returned only through
                ' SetInteger. This method does not assign it to OnlineServiceRef.
                ReturnValue = Helm4DB.OnlineServiceAdd(ConnRef, OnlineServiceRef.OnlineServiceType.Code, OnlineServiceRef.Name, OnlineServiceRef.AccountId, OnlineServiceRef.PackageId, OnlineServiceRef.PlanTemplateId, OnlineServiceRef.CreationDateUTC.Ticks, OnlineServiceId, Nothing)
                If ReturnValue = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure OnlineServiceAdd executed successfully.")
                    ResultRef.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceAdd")
                    ResultRef.SetInteger(OnlineServiceId)
                    'Update the HelmObject flags
                    OnlineServiceRef.IsNew = False
                    OnlineServiceRef.IsDirty = False
                End If
            Catch ex As SqlException
                Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure OnlineServiceAdd failed with the following exceptions...")
                ResultRef.SetResponse(ResponseStatus.Fail, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceAdd")
                Dim Sqle As SqlError
                For Each Sqle In ex.Errors
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", Sqle.Procedure, Sqle.Number, Sqle.Message))
                Next
                ResultRef.AdvancedErrors = String.Format("An exception occurred while attempting to add an Online Service: {0}", ex.StackTrace)
            Finally
                If ConnRef.State = ConnectionState.Open Then
                    ConnRef.Close()
                    ConnRef.Dispose()
                End If
            End Try
        Else
            If OnlineServiceRef.IsDirty Then
                'Connect to the database
                ConnRef.ConnectionString = HelmData.GetInstance.GetConnStr
                Try
                    Parameters.AppendFormat("(@OnlineServiceId: {0}, @OnlineServiceTypeCode: {1}, ", OnlineServiceRef.OnlineServiceId, OnlineServiceRef.OnlineServiceType.Code)
                    Parameters.AppendFormat("@Name: {0}, @AccountId: {1}, ", OnlineServiceRef.Name, OnlineServiceRef.AccountId)
                    Parameters.AppendFormat("@PackageId: {0}, @PlanTemplateId: {1}, ", OnlineServiceRef.PackageId, OnlineServiceRef.PlanTemplateId)
                    ' The update sends LastModifiedDateUTC as ticks, and this method does not
                    ' refresh that value before sending it.
                    Parameters.AppendFormat("@LastModifiedDate: {0})", OnlineServiceRef.LastModifiedDateUTC.Ticks)
                    'Open the Connection
                    ConnRef.Open()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure OnlineServiceUpdate with parameters {0}.", Parameters.ToString))
                    ReturnValue = Helm4DB.OnlineServiceUpdate(ConnRef, OnlineServiceRef.OnlineServiceId, OnlineServiceRef.OnlineServiceType.Code, OnlineServiceRef.Name, OnlineServiceRef.AccountId, OnlineServiceRef.PackageId, OnlineServiceRef.PlanTemplateId, OnlineServiceRef.LastModifiedDateUTC.Ticks, Nothing)
                    If ReturnValue = 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure OnlineServiceUpdate executed successfully.")
                        ResultRef.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceUpdate")
                        ResultRef.SetInteger(OnlineServiceRef.OnlineServiceId)
                        'Update the HelmObject flags
                        OnlineServiceRef.IsNew = False
                        OnlineServiceRef.IsDirty = False
                    End If
                Catch ex As SqlException
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure OnlineServiceUpdate failed with the following exceptions...")
                    ResultRef.SetResponse(ResponseStatus.Fail, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceUpdate")
                    Dim Sqle As SqlError
                    For Each Sqle In ex.Errors
                        Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", Sqle.Procedure, Sqle.Number, Sqle.Message))
                    Next
                    ResultRef.AdvancedErrors = String.Format("An exception occurred while attempting to update an Online Service: {0}", ex.StackTrace)
                Finally
                    If ConnRef.State = ConnectionState.Open Then
                        ConnRef.Close()
                        ConnRef.Dispose()
                    End If
                End Try
            End If
        End If
        Return ResultRef
    End Function

    'Delete an Online Service
    Friend Shared Function Delete(ByRef OnlineServiceRef As OnlineService) As Result
        ' Deletes the online service row by id through OnlineServiceDelete and, on success,
        ' returns the id as the result integer. The object in memory is not changed.
        Dim ResultRef As New Result
        'Connect to the database
        Dim ConnRef As New SqlConnection
        Dim ReturnValue As Integer
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete an Online Service from the database.")
        'Connect to the database
        ConnRef.ConnectionString = HelmData.GetInstance.GetConnStr
        Try
            'Open the Connection
            ConnRef.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Executing stored procedure OnlineServiceDelete with parameters (@OnlineServiceId: {0}).", OnlineServiceRef.OnlineServiceId))
            ReturnValue = Helm4DB.OnlineServiceDelete(ConnRef, OnlineServiceRef.OnlineServiceId, Nothing)
            If ReturnValue = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure OnlineServiceDelete executed successfully.")
                ResultRef.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceDelete")
                ResultRef.SetInteger(OnlineServiceRef.OnlineServiceId)
            End If
        Catch ex As SqlException
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure OnlineServiceDelete failed with the following exceptions...")
            ResultRef.SetResponse(ResponseStatus.Fail, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceDelete")
            Dim Sqle As SqlError
            For Each Sqle In ex.Errors
                Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", Sqle.Procedure, Sqle.Number, Sqle.Message))
            Next
            ResultRef.AdvancedErrors = String.Format("An exception occurred while attempting to delete an Online Service: {0}", ex.StackTrace)
        Finally
            If ConnRef.State = ConnectionState.Open Then
                ConnRef.Close()
                ConnRef.Dispose()
            End If
        End Try
        Return ResultRef
    End Function

    Friend Shared Function UpdateLimits(ByRef OnlineServiceRef As OnlineService, ByRef LimitsRef As ServiceLimitCollection, ByVal LimitValues As ProviderLimitBaseCollection) As Result
        ' Applies each given ServiceLimit to the online service with hierarchy updates. The
        ' existing OnlineServiceLimit is used, or a new one is created at usage 0. It is then set
        ' to the value provided under its name, or, when there is none, given usage 1 with the
        ' limit's Action. Every limit is attempted; failures are collected as children and turn
        ' the response to Fail.
        Dim ResultRef As New Result
        Dim InnerResultRef As Result = Nothing
        Dim OnlineServiceLimitRef As OnlineServiceLimit = Nothing
        Dim LimitValueRef As ProviderLimitBase = Nothing
        Dim SuccessFlag As Boolean = True
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateLimits", String.Format("Attempting to update the Limits for Online Service Id {0}.", OnlineServiceRef.OnlineServiceId))
        Try
            'Create the service Limits
            For Each LimitRef As ServiceLimit In LimitsRef
                OnlineServiceLimitRef = OnlineServiceRef.GetLimit(LimitRef.Name, LimitRef.ProviderGuid, LimitRef.ProviderType.Code)
                If OnlineServiceLimitRef Is Nothing Then
                    OnlineServiceLimitRef = New OnlineServiceLimit(LimitRef.Name, LimitRef.GetFriendlyName(False), LimitRef.Type, OnlineServiceRef.OnlineServiceId, LimitRef.ProviderGuid, LimitRef.ProviderType.Code, OnlineServiceRef.OnlineServiceType.Code, True, 0, DateTime.UtcNow, DateTime.UtcNow)
                End If
                ' LimitValueRef is reassigned only when LimitValues is given. When LimitValues is
                ' Nothing it stays Nothing, and every limit takes the usage-1-with-Action path.
                If Not LimitValues Is Nothing Then
                    LimitValueRef = LimitValues.Entry(LimitRef.Name)
                End If
                If LimitValueRef Is Nothing Then
                    InnerResultRef = OnlineServiceLimitRef.SetUsage(1, LimitRef.Action, True)
                Else
                    InnerResultRef = OnlineServiceLimitRef.SetUsage(LimitValueRef.Value, LimitActionType.Set, True)
                End If
                If InnerResultRef.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateLimits", String.Format("Successfully updated Limit {0} for Online Service Id {1}.", LimitRef.Name, OnlineServiceRef.OnlineServiceId))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateLimits", String.Format("Failed to updated Limit {0} for Online Service Id {1}.", LimitRef.Name, OnlineServiceRef.OnlineServiceId))
                    SuccessFlag = False
                    ResultRef.AppendChild(InnerResultRef)
                End If
            Next
            If SuccessFlag Then
                'Send Notification
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateLimits", String.Format("Successfully updated Limits for Online Service Id {0}.", OnlineServiceRef.OnlineServiceId))
                ResultRef.SetResponse(ResponseStatus.Success, 34, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess")
            Else
                'Send Notification
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateLimits", String.Format("Failed to update Limits for Online Service Id {0}.", OnlineServiceRef.OnlineServiceId))
                ResultRef.SetResponse(ResponseStatus.Fail, 34, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError")
            End If
        Catch ex As Exception
            'WE QUICK ABORT HERE
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateLimits", String.Format("The exception {0} occurred while attempting to update the Online Service's Limits.", ex.Message))
            ResultRef.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            ResultRef.AdvancedErrors = String.Format("The following exception occurred while attempting to update the Online Service's Limits: {0}.", ex.StackTrace)
        End Try
        Return ResultRef
    End Function

    Friend Shared Function GetDiskspace(ByRef OnlineServiceRef As OnlineService, ByRef TasksRef As TaskCollection) As Result
        ' Real-time diskspace counterpart of GetBandWidth. It runs the broker tasks, writes every
        ' //diskspace/diskspace_usage node of each successful result with UpdateDiskspace, then
        ' recomputes limits with UpdateDiskspaceUsage. Nodes are written one by one, without
        ' grouping by date. A failed write clears ExecuteFlag, so the recomputation is skipped,
        ' while a failed task result only sets DiskHasError.
        Dim FinalResultRef As New Result
        Dim InnerResultRef As Result = Nothing
        Dim LimitResultRef As Result = Nothing
        Dim ExecuteFlag As Boolean = True
        Dim DiskInfoXmlRef As XmlDocument = Nothing
        Dim ServiceNodesRef As XmlNodeList = Nothing
        Dim DiskspaceResultRef As Result = Nothing
        Dim DiskHasError As Boolean = False
        Dim ServiceKey() As String
        Dim Values() As String
        Dim RetrievalDate As DateTime = DateTime.UtcNow
        Dim ServiceId As Integer = 0
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", "Attempting to retrieve Online Service Diskspace in real time.")
        Try
            'Execute the Broker Tasks
            LimitResultRef = CoreEngine.GetInstance.ExecuteBrokerTasks(TasksRef)
            LimitResultRef.ResetPointers()
            'Check if we have only one Task
            If TasksRef.Count = 1 Then
                InnerResultRef = LimitResultRef
            Else
                InnerResultRef = LimitResultRef.NextChild
            End If
            DiskHasError = False
            Do
                If Not InnerResultRef Is Nothing Then
                    If InnerResultRef.Status = ResponseStatus.Success Then
                        DiskInfoXmlRef = InnerResultRef.GetXml
                        If Not DiskInfoXmlRef Is Nothing Then
                            ServiceNodesRef = DiskInfoXmlRef.SelectNodes("//diskspace/diskspace_usage")
                            ServiceKey = InnerResultRef.Key.Split(New Char() {":"c})
                            'We need to get the Service Id
                            Values = ServiceKey(1).Split(New Char() {"|"c})
                            ' Same key layout as for bandwidth: the ServiceId is the second '|'
                            ' part of the text after ':'.
                            ServiceId = Integer.Parse(Values(1))
                            For Each DiskUsageNodeRef As XmlNode In ServiceNodesRef
                                ' Each node needs numeric date and used_bytes attributes. A
                                ' missing attribute or non-numeric text throws, and the outer
                                ' Catch handles it.
                                DiskspaceResultRef = UpdateDiskspace(Long.Parse(DiskUsageNodeRef.Attributes("date").Value), OnlineServiceRef.OnlineServiceId, ServiceId, OnlineServiceRef.PackageId, Long.Parse(DiskUsageNodeRef.Attributes("used_bytes").Value))
                                If DiskspaceResultRef.Status = ResponseStatus.Fail Then
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", String.Format("Failed to update the Diskpace for Service Id {0}.", InnerResultRef.Key))
                                    FinalResultRef.AppendChild(LimitResultRef)
                                    ExecuteFlag = False
                                    Exit For
                                End If
                            Next
                        End If
                    Else
                        'Desired diskspace cannot be retrieved since some servers where unavailable
                        Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", String.Format("Failed to retrieve the Diskspace data for Online Service Id {0}, Key={1}, Error: {2}", OnlineServiceRef.OnlineServiceId, InnerResultRef.Key, InnerResultRef.AdvancedErrors))
                        ' Here the failed task result itself is attached, whereas a failed write
                        ' attaches the whole broker result.
                        FinalResultRef.AppendChild(InnerResultRef)
                        DiskHasError = True
                    End If
                End If
                InnerResultRef = LimitResultRef.NextChild
            Loop Until InnerResultRef Is Nothing
            If ExecuteFlag = True Then
                'Save Total Diskspace to the parent Online Service
                LimitResultRef = UpdateDiskspaceUsage(OnlineServiceRef, True)
                If LimitResultRef.Status = ResponseStatus.Fail Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", String.Format("Failed to update the Diskspace usage figures for Online Service Id {0}.", OnlineServiceRef.OnlineServiceId))
                    FinalResultRef.AppendChild(LimitResultRef)
                    ExecuteFlag = False
                End If
            End If
            If ExecuteFlag = True Then
                'STEP x: Send Notification
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", String.Format("Successfully retrieved the Diskspace data for Online Service Id {0}.", OnlineServiceRef.OnlineServiceId))
                FinalResultRef.SetResponse(ResponseStatus.Success, 44, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess", String.Format("domainname={0}", OnlineServiceRef.Name))
            Else
                'STEP x: Send Notification
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", String.Format("Failed to retrieve the Diskspace data for Online Service Id {0}.", OnlineServiceRef.OnlineServiceId))
                FinalResultRef.SetResponse(ResponseStatus.Fail, 58, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", String.Format("domainname={0}", OnlineServiceRef.Name))
            End If
            ' DiskHasError replaces a success response, so the call reports Fail when any task
            ' failed, even though the totals were recomputed.
            If DiskHasError Then
                'Desired diskspace cannot be retrieved since some servers where unavailable
                FinalResultRef.SetResponse(ResponseStatus.Fail, 58, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", String.Format("domainname={0}", OnlineServiceRef.Name))
            End If
        Catch ex As Exception
            'WE QUICK ABORT HERE
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", String.Format("The exception {0} occurred while attempting to retrieve the Diskspace for an Online Service.", ex.Message))
            FinalResultRef.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            FinalResultRef.AdvancedErrors = String.Format("The following exception occurred while attempting to retrieve the Diskspace for a Online Service: {0}.", ex.StackTrace)
        End Try
        Return FinalResultRef
    End Function

    'Save the Online Service Diskspace to the Database
    Private Shared Function UpdateDiskspace(ByVal RetrievalDate As Long, ByVal OnlineServiceId As Integer, ByVal ServiceId As Integer, ByVal PackageId As Integer, ByVal BytesUsed As Long) As Result
        ' Writes one diskspace reading for one service through DiskspaceUpdate, with the current
        ' UTC ticks as the last-modified time.
        Dim ResultRef As New Result
        Dim ConnRef As New SqlConnection
        Dim ReturnValue As Integer
        Dim LastModifiedDate As DateTime = DateTime.UtcNow
        Dim Parameters As New StringBuilder
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateDiskspace", "Attempting to save Diskspace data to the database.")
        'Connect to the database
        ConnRef.ConnectionString = HelmData.GetInstance.GetConnStr
        Try
            Parameters.AppendFormat("(@RetrievalDate: {0}, @OnlineServiceID: {1}, ", RetrievalDate, OnlineServiceId)
            Parameters.AppendFormat("@ServiceId: {0}, @PackageId: {1}, ", ServiceId, PackageId)
            Parameters.AppendFormat("@BytesUsed: {0}, @LastModifiedDate: {1}) ", BytesUsed, LastModifiedDate.Ticks)
            'Open the Connection
            ConnRef.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateDiskspace", String.Format("Executing stored procedure DiskspaceUpdate with parameters {0}.", Parameters.ToString))
            ReturnValue = Helm4DB.DiskspaceUpdate(ConnRef, RetrievalDate, OnlineServiceId, ServiceId, PackageId, BytesUsed, LastModifiedDate.Ticks, Nothing)
            If ReturnValue = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateDiskspace", "The stored procedure DiskspaceUpdate executed successfully.")
                ResultRef.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DiskspaceUpdate")
            End If
        Catch ex As SqlException
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateDiskspace", "The stored procedure DiskspaceUpdate failed with the following exceptions...")
            ResultRef.SetResponse(ResponseStatus.Fail, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DiskspaceUpdate")
            Dim Sqle As SqlError
            For Each Sqle In ex.Errors
                Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateDiskspace", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", Sqle.Procedure, Sqle.Number, Sqle.Message))
            Next
            ResultRef.AdvancedErrors = String.Format("An exception occurred while attempting to save Online Service Diskspace usage: {0}", ex.StackTrace)
        Finally
            If ConnRef.State = ConnectionState.Open Then
                ConnRef.Close()
                ConnRef.Dispose()
            End If
        End Try
        Return ResultRef
    End Function

    'Update the Online Service Diskspace
    Friend Shared Function UpdateDiskspaceUsage(ByRef OnlineServiceRef As OnlineService, ByVal UpdateHierarchy As Boolean) As Result
        ' Runs the same stages as UpdateBandwidthUsage, without a date range. It sets MaxDiskspace
        ' to zero for services that do not collect diskspace, and sets each provider's
        ' MaxDiskspace from OnlineServiceTotalDiskspaceGet. It then sets the per-type MaxDiskspace
        ' limits and MaxTotalDiskspace. The only column read for usage is TotalDiskspace.
        Dim ResultRef As New Result
        'Connect to the database
        Dim ConnRef As New SqlConnection
        Dim ReaderRef As IDataReader = Nothing
        Dim LimitRef As OnlineServiceLimit = Nothing
        Dim SuccessFlag As Boolean = True
        Dim ReturnValue As Integer
        Dim InnerResultRef As Result = Nothing
        Dim DiskspaceData As Long
        Dim TotalDiskspace As Long
        ' Follows the same seeding rule as the bandwidth dictionary: a type missing here throws in
        ' the row loop and ends that loop with failure.
        Dim TotalDiskspaceCount As New Dictionary(Of Integer, Long)
        Try
            'Set the values to zero
            For Each OnlineServiceServiceRef As OnlineServiceService In OnlineServiceRef.Services
                If Not OnlineServiceServiceRef.IsDiskspaceCollected Then
                    'Update Total Online Service Diskspace to Zero
                    LimitRef = OnlineServiceRef.GetLimit("MaxDiskspace", OnlineServiceServiceRef.ProviderGuid, OnlineServiceServiceRef.ProviderTypeCode)
                    If Not LimitRef Is Nothing Then
                        InnerResultRef = LimitRef.SetUsage(0, LimitActionType.Set, UpdateHierarchy)
                        If InnerResultRef.Status = ResponseStatus.Fail Then
                            ResultRef.AppendChild(InnerResultRef)
                            SuccessFlag = False
                            Exit For
                        End If
                    End If
                End If
                If Not TotalDiskspaceCount.ContainsKey(OnlineServiceServiceRef.OnlineServiceType.Code) Then
                    TotalDiskspaceCount.Add(OnlineServiceServiceRef.OnlineServiceType.Code, 0)
                End If
            Next
            'Total Up the Diskspace
            If SuccessFlag Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateDiskspaceUsage", "Attempting to retrieve Online Service Diskspace usage from the database.")
                'Connect to the database
                ConnRef.ConnectionString = HelmData.GetInstance.GetConnStr
                'Open the Connection
                ConnRef.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateDiskspaceUsage", String.Format("Executing stored procedure OnlineServiceTotalDiskspaceGet with parameters (@OnlineServiceId: {0}).", OnlineServiceRef.OnlineServiceId))
                ReturnValue = Helm4DB.OnlineServiceTotalDiskspaceGet(ConnRef, OnlineServiceRef.OnlineServiceId, ReaderRef)
                If ReturnValue = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateDiskspaceUsage", "The stored procedure OnlineServiceTotalDiskspaceGet executed successfully.")
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateDiskspaceUsage", "Setting the Online Service diskspace usage figures.")
                    While ReaderRef.Read
                        Try
                            'Update Total Online Service Diskspace
                            LimitRef = OnlineServiceRef.GetLimit("MaxDiskspace", CType(ReaderRef.Item("ProviderGuid"), Guid), CType(ReaderRef.Item("ProviderTypeCode"), Integer))
                            If Not LimitRef Is Nothing Then
                                If LimitRef.Usage = 0 Then
                                    LimitRef.IsNew = True
                                Else
                                    LimitRef.IsDirty = True
                                End If
                                'Update the Total
                                DiskspaceData = CType(ReaderRef.Item("TotalDiskspace"), Long)
                                InnerResultRef = LimitRef.SetUsage(DiskspaceData, LimitActionType.Set, UpdateHierarchy)
                                If InnerResultRef.Status = ResponseStatus.Success Then
                                    TotalDiskspace += DiskspaceData
                                    'Update the Service Type Total Diskspace
                                    TotalDiskspaceCount(LimitRef.OnlineServiceType.Code) += DiskspaceData
                                Else
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateDiskspaceUsage", String.Format("Failed to update the Limit {0} for the Online Service diskspace usage figures.", LimitRef.Name))
                                    SuccessFlag = False
                                    ResultRef.AppendChild(InnerResultRef)
                                End If
                            End If
                        Catch ex As Exception
                            'WE QUICK ABORT HERE
                            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateDiskspaceUsage", String.Format("The exception {0} occurred while attempting to update Diskspace Usage.", ex.Message))
                            ResultRef.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                            ResultRef.AdvancedErrors = String.Format("The following exception occurred while attempting to update Diskspace Usage: {0}", ex.StackTrace)
                            SuccessFlag = False
                            Exit While
                        End Try
                    End While
                    'Update the total Online Service Service Type Diskspace
                    If SuccessFlag = True Then
                        For Each ServiceTypeTotal As KeyValuePair(Of Integer, Long) In TotalDiskspaceCount
                            LimitRef = OnlineServiceRef.GetLimit("MaxDiskspace", Guid.Empty, 0, ServiceTypeTotal.Key)
                            If Not LimitRef Is Nothing Then
                                InnerResultRef = LimitRef.SetUsage(ServiceTypeTotal.Value, LimitActionType.Set, UpdateHierarchy)
                                If InnerResultRef.Status = ResponseStatus.Fail Then
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateDiskspaceUsage", String.Format("Failed to update the Limit {0} for the Online Service type {1} total diskspace usage figures.", LimitRef.Name, ServiceTypeTotal.Key))
                                    SuccessFlag = False
                                    ResultRef.AppendChild(InnerResultRef)
                                    Exit For
                                End If
                            End If
                        Next
                        'Update the total Online Service Diskspace
                        If SuccessFlag = True Then
                            LimitRef = OnlineServiceRef.GetLimit("MaxTotalDiskspace", Guid.Empty, 0, 0)
                            If Not LimitRef Is Nothing Then
                                ' Unlike the bandwidth grand total, this limit is also flagged
                                ' IsNew or IsDirty before it is set.
                                If LimitRef.Usage = 0 Then
                                    LimitRef.IsNew = True
                                Else
                                    LimitRef.IsDirty = True
                                End If
                                InnerResultRef = LimitRef.SetUsage(TotalDiskspace, LimitActionType.Set, UpdateHierarchy)
                                If InnerResultRef.Status = ResponseStatus.Fail Then
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateDiskspaceUsage", String.Format("Failed to update the Limit {0} for the Online Service total diskspace usage figures.", LimitRef.Name))
                                    SuccessFlag = False
                                    ResultRef.AppendChild(InnerResultRef)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            If SuccessFlag = True Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateDiskspaceUsage", String.Format("Successfully updated the Diskspace Usage for Online Service Id {0}.", OnlineServiceRef.OnlineServiceId))
                'Send Notification
                ResultRef.SetResponse(ResponseStatus.Success, 45, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess", String.Format("domainname={0}", OnlineServiceRef.Name))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateDiskspaceUsage", String.Format("Failed to update the Diskspace Usage for Online Service Id {0}.", OnlineServiceRef.OnlineServiceId))
                'Send Notification
                ResultRef.SetResponse(ResponseStatus.Fail, 59, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", String.Format("domainname={0}", OnlineServiceRef.Name))
            End If
        Catch ex As SqlException
            Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateDiskspaceUsage", "The stored procedure OnlineServiceTotalDiskspaceGet failed with the following exceptions...")
            ResultRef.SetResponse(ResponseStatus.Fail, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceTotalDiskspaceGet")
            Dim Sqle As SqlError
            For Each Sqle In ex.Errors
                Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "UpdateDiskspaceUsage", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", Sqle.Procedure, Sqle.Number, Sqle.Message))
            Next
            ResultRef.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve the Total Diskspace for a Online Service: {0}", ex.StackTrace)
        Finally
            If Not ReaderRef Is Nothing Then
                ReaderRef.Dispose()
            End If
            If ConnRef.State = ConnectionState.Open Then
                ConnRef.Close()
                ConnRef.Dispose()
            End If
        End Try
        Return ResultRef
    End Function

    Friend Shared Function ExecuteProvisionMethods(ByRef OnlineServiceRef As OnlineService, ByRef ProvisioningMethodsRef As PlanTemplateProvisionCollection, ByRef TaskProperties As ParameterPropertyCollection) As Result
        ' Turns the plan template's provisioning methods into a chain of broker tasks and runs
        ' them. Each method is matched by module guid to a service, or else an extension, of the
        ' online service. When a package exists, its limits are checked first, and a method that
        ' fails the check is skipped. Each task gets its resolved parameters, public properties
        ' and package limits, and depends on the task built before it. After a fully successful
        ' run, SetLimits applies the returned usage with initialisation on.
        Dim ResultRef As New Result
        Dim InnerResultRef As Result = Nothing
        Dim FailedOnLimitFlag As Boolean = False
        Dim OnlineServiceServiceRef As OnlineServiceService = Nothing
        Dim OnlineServiceServiceExtensionRef As OnlineServiceServiceExtension = Nothing
        Dim ParametersRef As ParameterPropertyCollection = Nothing
        Dim MethodRef As ServiceMethod = Nothing
        Dim NewTaskRef As Task = Nothing
        Dim PreviousTaskRef As Task = Nothing
        Dim TasksRef As New TaskCollection
        Dim LimitRef As OnlineServiceLimit = Nothing
        Dim PublicPropertiesRef As PublicPropertiesCollection = Nothing
        ' Receives the name of the limit that CheckMethodLimit failed on, for use in the error
        ' text.
        Dim FailedLimitName As String = String.Empty
        Dim OnlineServiceServiceRefInner As OnlineServiceService = Nothing
        Dim OnlineServiceServiceExtensionRefInner As OnlineServiceServiceExtension = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteProvisioningMethods", String.Format("Preparing to execute Provisioning tasks for Online Service {0}.", OnlineServiceRef.Name))
        'STEP 1: Ensure that we have methods to execute
        If ProvisioningMethodsRef.Count = 0 Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteProvisioningMethods", "There are no Provisioning tasks queued for execution.")
            ' An empty set of provisioning methods counts as success.
            ResultRef.SetResponse(ResponseStatus.Success, 46, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess", String.Format("domainname={0}", OnlineServiceRef.Name))
        Else
            For Each ProvisioningMethodRef As PlanTemplateProvision In ProvisioningMethodsRef
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteProvisioningMethods", String.Format("Searching for method {0} in Online Service Services.", ProvisioningMethodRef.TargetMethod.Name))
                ' Services are searched before extensions, so a guid that matches both resolves to
                ' the service.
                If OnlineServiceRef.Services.Contains(ProvisioningMethodRef.TargetMethod.ModuleGuid, OnlineServiceServiceRef) Then
                    If Not OnlineServiceRef.ParentPackage Is Nothing Then
                        ' Only refreshed when a package exists. Without one it stays False and no
                        ' limits are checked.
                        FailedOnLimitFlag = CheckMethodLimit(OnlineServiceRef, ProvisioningMethodRef, CType(OnlineServiceServiceRef, ServiceBase), FailedLimitName)
                        If FailedOnLimitFlag Then
                            ' The loop carries on after a limit failure, and the response set
                            ' after the loop replaces this one.
                            ResultRef.SetResponse(ResponseStatus.Fail, 60, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", String.Format("provisioningmethodfriendlyname={0}|domainname={1}|limitfriendlyname={2}", ProvisioningMethodRef.FriendlyName, OnlineServiceRef.Name, FailedLimitName))
                        End If
                    End If
                    'Define the Task to execute
                    If Not FailedOnLimitFlag Then
                        'Task Set up
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteProvisioningMethods", "Configuring Provisioning tasks.")
                        ParametersRef = New ParameterPropertyCollection
                        If Not TaskProperties Is Nothing Then
                            ' TaskProperties are copied into every service task's parameters
                            ' before the method-specific parameters are added.
                            ParametersRef.AddRange(TaskProperties)
                        End If

                        'Add Public Parameters
                        PublicPropertiesRef = OnlineServiceServiceEngine.GetPublicProperties(OnlineServiceServiceRef, OnlineServiceRef.Services)

                        ' The service was matched on the module guid; this compares that guid
                        ' again with the service's ProviderGuid, and no task is built when they
                        ' differ.
                        If OnlineServiceServiceRef.ProviderGuid.CompareTo(ProvisioningMethodRef.TargetMethod.ModuleGuid) = 0 Then
                            'Add Resources to the Parameter Collection
                            MethodRef = OnlineServiceServiceRef.Method(ProvisioningMethodRef.TargetMethod.Name)
                            For Each Parameterref As PlanTemplateProvisionParameter In ProvisioningMethodRef.GetServiceParameters(OnlineServiceServiceRef.ServiceId)
                                If String.Compare(Parameterref.Type, "reference", True) = 0 Then
                                    'The value is a reference to a HelmObject. Find the HelmObject 
                                    'linked to the current Plan Template's Online Service
                                    OnlineServiceServiceRefInner = RefServiceHook.GetService(OnlineServiceRef, Parameterref.ReferenceGuid)
                                    If OnlineServiceServiceRefInner Is Nothing Then
                                        OnlineServiceServiceRefInner = OnlineServiceRef.GetService(Parameterref.ReferenceGuid.ToString.ToUpper)
                                    End If

                                    If Not OnlineServiceServiceRefInner Is Nothing Then
                                        ParametersRef.Add(New ParameterProperty(Parameterref.Name, OnlineServiceServiceRefInner.GetSetting(Parameterref.Name).SettingValue))
                                    End If
                                Else
                                    'It's just a value. Add it to the Task dictionary
                                    ParametersRef.Add(New ParameterProperty(Parameterref.Name, Parameterref.Value))
                                End If
                            Next
                            'VIRTUAL DIRECTORIES TASK HACK AS IT'S TOO COMPLICATED TO SET IT OUT ELSEWHERE.
                            If ProvisioningMethodRef.TargetMethod.Name = "AddPhysicalVirtualDirectory" OrElse _
                                ProvisioningMethodRef.TargetMethod.Name = "AddVirtualDirectory" OrElse _
                                ProvisioningMethodRef.TargetMethod.Name = "AddApplication" Then
                                ' Passes 'True' when the plan template's account has no parent and
                                ' 'False' otherwise, as the text from Boolean.ToString.
                                ParametersRef.Add(New ParameterProperty("AddPhysicalDirAsAdmin", (Not ProvisioningMethodRef.ParentPlanTemplate.ParentAccount.HasParent).ToString))
                            End If

                            'Add the Online Service Service
                            NewTaskRef = New Task((TasksRef.Count + 1).ToString, ProvisioningMethodRef.TargetMethod.Name, OnlineServiceServiceRef, ParametersRef, PublicPropertiesRef)
                            NewTaskRef.SetOnlineService(OnlineServiceRef)
                            'Set the Limits and associate the limited parent
                            If Not OnlineServiceRef.ParentPackage Is Nothing Then
                                NewTaskRef.SetLimits(OnlineServiceRef.ParentPackage.GetLimits)
                            End If
                            If Not PreviousTaskRef Is Nothing Then
                                ' Each task depends on the one built before it, forming one chain
                                ' in method order. A skipped method leaves the chain linked to the
                                ' last task that was built.
                                NewTaskRef.Dependencies.Add(PreviousTaskRef)
                            End If
                            TasksRef.Add(NewTaskRef)
                            PreviousTaskRef = NewTaskRef
                        End If
                    End If
                ElseIf OnlineServiceRef.Services.Extensions.Contains(ProvisioningMethodRef.TargetMethod.ModuleGuid, OnlineServiceServiceExtensionRef) Then
                    If Not OnlineServiceRef.ParentPackage Is Nothing Then
                        FailedOnLimitFlag = CheckMethodLimit(OnlineServiceRef, ProvisioningMethodRef, CType(OnlineServiceServiceExtensionRef, ServiceBase), FailedLimitName)
                        If FailedOnLimitFlag Then
                            ResultRef.SetResponse(ResponseStatus.Fail, 60, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", String.Format("provisioningmethodfriendlyname={0}|domainname={1}|limitfriendlyname={2}", ProvisioningMethodRef.FriendlyName, OnlineServiceRef.Name, FailedLimitName))
                        End If
                    End If
                    'Define the Task to execute
                    If Not FailedOnLimitFlag Then
                        'Task Set up
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteProvisioningMethods", "Configuring Provisioning tasks.")
                        ' Extension tasks start from an empty parameter collection; TaskProperties
                        ' are not copied in this branch.
                        ParametersRef = New ParameterPropertyCollection
                        'Add Public Parameters
                        PublicPropertiesRef = OnlineServiceServiceEngine.GetPublicProperties(OnlineServiceServiceExtensionRef, OnlineServiceRef.Services)

                        If OnlineServiceServiceExtensionRef.ProviderGuid.CompareTo(ProvisioningMethodRef.TargetMethod.ModuleGuid) = 0 Then
                            'Add Resources to the Parameter Collection
                            For Each Parameterref As PlanTemplateProvisionParameter In ProvisioningMethodRef.GetServiceParameters(OnlineServiceServiceExtensionRef.ServiceId)
                                If String.Compare(Parameterref.Type, "reference", True) = 0 Then
                                    'The value is a reference to a HelmObject. Find the HelmObject 
                                    'linked to the current Plan Template's Online Service
                                    OnlineServiceServiceExtensionRefInner = OnlineServiceRef.GetExtension(Parameterref.ReferenceGuid.ToString.ToUpper)
                                    If Not OnlineServiceServiceExtensionRefInner Is Nothing Then
                                        ParametersRef.Add(New ParameterProperty(Parameterref.Name, OnlineServiceServiceExtensionRefInner.GetSetting(Parameterref.Name).SettingValue))
                                    End If
                                Else
                                    'It's just a value. Add it to the Task dictionary
                                    ParametersRef.Add(New ParameterProperty(Parameterref.Name, Parameterref.Value))
                                End If
                            Next

                            'Add the Online Service Service Extension
                            NewTaskRef = New Task((TasksRef.Count + 1).ToString, ProvisioningMethodRef.TargetMethod.Name, OnlineServiceServiceExtensionRef, ParametersRef, PublicPropertiesRef)
                            NewTaskRef.SetOnlineService(OnlineServiceRef)
                            'Set the Limits and associate the limited parent
                            If Not OnlineServiceRef.ParentPackage Is Nothing Then
                                NewTaskRef.SetLimits(OnlineServiceRef.ParentPackage.GetLimits)
                            End If
                            If Not PreviousTaskRef Is Nothing Then
                                NewTaskRef.Dependencies.Add(PreviousTaskRef)
                            End If
                            TasksRef.Add(NewTaskRef)
                            PreviousTaskRef = NewTaskRef
                        End If
                    End If
                Else
                    'We should never get here as it conflicts with the Service Hook
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteProvisioningMethods", String.Format("Unable to find Service for Guid {0} for Provisioning Method {1}", ProvisioningMethodRef.TargetMethod.ModuleGuid, ProvisioningMethodRef.TargetMethod.Name))
                    InnerResultRef = New Result()
                    InnerResultRef.SetResponse(ResponseStatus.Fail, 61, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", String.Format("METHOD_NAME={0}", ProvisioningMethodRef.TargetMethod.Name))
                    ' A method with no matching service or extension adds a Fail child but does
                    ' not stop the loop.
                    ResultRef.AppendChild(InnerResultRef)
                    'We carry on
                End If
            Next
            If TasksRef.Count = 0 Then
                'No Tasks were configured
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteProvisioningMethods", "Unable to execute Provisioning tasks.")
                ' With no tasks built, for example when every method failed its limit check, the
                ' call fails.
                ResultRef.SetResponse(ResponseStatus.Fail, 62, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", String.Format("domainname={0}", OnlineServiceRef.Name))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteProvisioningMethods", "Preparing to execute Provisioning tasks.")
                'STEP 1B: Execute the Broker Tasks
                InnerResultRef = CoreEngine.GetInstance.ExecuteBrokerTasks(TasksRef)
                'STEP 2: Set the Limits
                If InnerResultRef.AllStatus = ResponseStatus.Success Then
                    ' SetLimits walks the broker result tree. InitialiseValue True lets nodes
                    ' without a limit payload initialise limits from the service definition.
                    InnerResultRef.ResetPointers()
                    InnerResultRef = SetLimits(OnlineServiceRef, OnlineServiceRef.Services, InnerResultRef, TasksRef, OnlineServiceRef.GetLimits, True)
                End If
                ' When the broker run was not fully successful, SetLimits was skipped, so this
                ' check sees the broker result itself.
                If InnerResultRef.AllStatus = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteProvisioningMethods", String.Format("Successfully executed Provisioning tasks for Online Service {0}.", OnlineServiceRef.Name))
                    'Send Notification
                    ResultRef.SetResponse(ResponseStatus.Success, 46, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess", String.Format("domainname={0}", OnlineServiceRef.Name))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteProvisioningMethods", String.Format("Failed to Execute Provisioning Methods for the Online Service {0}.", OnlineServiceRef.Name))
                    ResultRef.SetResponse(ResponseStatus.Fail, 62, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", String.Format("domainname={0}", OnlineServiceRef.Name))
                    ' The inner result, from the broker or from SetLimits, is attached for detail.
                    ResultRef.AppendChild(InnerResultRef)
                End If
            End If
        End If
        Return ResultRef
    End Function

    ''' <summary>
    ''' Returns True, with the limit's name in FailedLimitNameRef, at the first limit of the method
    ''' that the package lacks or that fails the package check. Only limits with action Add or Use
    ''' are checked against the package; others pass once the package holds them.
    ''' OnlineServiceRef.ParentPackage must be set.
    ''' </summary>
    Private Shared Function CheckMethodLimit(ByRef OnlineServiceRef As OnlineService, ByRef ProvisionMethodRef As PlanTemplateProvision, ByRef ParentRef As ServiceBase, ByRef FailedLimitNameRef As String) As Boolean
        Dim FailFlag As Boolean = False
        For Each LimitRef As ServiceLimit In ProvisionMethodRef.GetLimits(ParentRef)
            ' Reset for each limit. Because the loop exits on the first failure, the returned
            ' value is either that failure or False from the last limit that passed.
            FailFlag = False
            If OnlineServiceRef.ParentPackage.GetLimit(LimitRef.Name, LimitRef.ProviderGuid, LimitRef.ProviderType.Code, OnlineServiceRef.OnlineServiceType.Code) Is Nothing Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CheckMethodLimit", String.Format("The Provisioning Method Limit {0} was not found in the Package Limits.", LimitRef.Name))
                FailFlag = True
                FailedLimitNameRef = LimitRef.Name
                Exit For
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CheckMethodLimit", String.Format("Checking Limit {0} for Provisioning Method {1}", LimitRef.Name, ProvisionMethodRef.TargetMethod.Name))
                Select Case LimitRef.Action
                    Case LimitActionType.Add, LimitActionType.Use
                        ' A True return from CheckLimit counts as failure for this method, and the
                        ' limit's name is passed back to the caller.
                        If OnlineServiceRef.ParentPackage.CheckLimit(LimitRef.Name, LimitRef.ProviderGuid, LimitRef.ProviderType.Code, LimitRef.OnlineServiceType.Code, LimitRef.Action) Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CheckMethodLimit", String.Format("The Limit check for Limit: {0} on the provisioning method {1} failed.", LimitRef.Name, ProvisionMethodRef.TargetMethod.Name))
                            FailFlag = True
                            FailedLimitNameRef = LimitRef.Name
                            Exit For
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CheckMethodLimit", String.Format("The Limit check for Limit: {0} on the provisioning method {1} passed.", LimitRef.Name, ProvisionMethodRef.TargetMethod.Name))
                        End If
                End Select
            End If
        Next
        Return FailFlag
    End Function

End Class
