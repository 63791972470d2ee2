' Moves plan template resource rows between SQL Server stored procedures and PlanTemplateResource
' objects, using shared functions only. Each function opens its own connection from HelmData's
' connection string and calls one Helm4DB wrapper. A return value of zero counts as success, and
' SQL errors are reported in a Response.Result instead of being thrown. Create builds an object
' from a PlanTemplate and a Resource, flags it new and hands it to the object's own Save. Save
' here picks the add or update procedure from the IsNew and IsDirty flags and clears both after a
' successful write. The two read functions query by the master template's id but stamp each object
' with the caller's template id.
Imports System.Text
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.Data

''' -----------------------------------------------------------------------------
''' Project	 : SOLTAVIK.Helm.Core
''' Class	 : PlanTemplates.PlanTemplateResourceEngine
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' This class provides the engine for the PlanTemplateResource
''' class and encapsulates all of the database access.
''' </summary>
Friend NotInheritable Class PlanTemplateResourceEngine
    ''' <summary>
    ''' Passed as the class name in every log call below, so log output keeps this text even if the
    ''' class is renamed, unless the constant is changed too.
    ''' </summary>
    Const ClassName As String = "PlanTemplateResourceEngine"

    'hide the constructor - this is a static class
    Private Sub New()
        ' Log
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

#Region " CRUD Methods "

    ''' <summary>
    ''' Builds a resource assignment in memory from the template's id and the resource's id, name,
    ''' provider, type code, distribution and usage flags, then persists it. PlanTemplateResourceRef
    ''' is assigned before the save, so after a failed save the caller still holds the unsaved
    ''' object. If the constructor itself throws, the reference keeps whatever it held on entry.
    ''' Unlike the other functions, this one catches any exception, including one from a null
    ''' template or resource reference, and turns it into a Failure result with code 1.
    ''' </summary>
    Friend Shared Function Create(ByRef PlanTemplateRef As PlanTemplate, ByRef ResourceRef As Resource, ByVal OnlineServiceTypeCode As Integer, ByVal AllowStaticIps As Boolean, ByVal IsPrimary As Boolean, ByVal CollectBandwidth As Boolean, ByVal CollectDiskspace As Boolean, ByRef PlanTemplateResourceRef As PlanTemplateResource) As Response.Result
        ' Starts as Nothing and is always replaced, either by the result of Save or by a new
        ' Failure result in the catch block.
        Dim myResults As Response.Result = Nothing
        ' The time is read once and passed as both the creation and last-modified date, so a
        ' freshly created object has the two equal to the tick, in UTC.
        Dim now As Date = Date.UtcNow

        ' Log
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Plan Template Resource.")

        Try
            'create a new object instance
            PlanTemplateResourceRef = New PlanTemplateResource(PlanTemplateRef.PlanTemplateId, _
                                                               ResourceRef.ResourceId, _
                                                               AllowStaticIps, _
                                                               IsPrimary, _
                                                               CollectBandwidth, _
                                                               CollectDiskspace, _
                                                               ResourceRef.Name, _
                                                               ResourceRef.ProviderGuid, _
                                                               ResourceRef.Type.Code, _
                                                               OnlineServiceTypeCode, _
                                                               ResourceRef.Distribution, _
                                                               ResourceRef.IsDistributedToPrimaryResource, _
                                                               ResourceRef.IsInUse, _
                                                               now, _
                                                               now)

            'mark the object new (as opposed to dirty) to avoid a try to update
            PlanTemplateResourceRef.IsNew = True

            'add the object to the database
            myResults = PlanTemplateResourceRef.Save()

            ' The status comes from the object's Save. This branch only logs, and the result is
            ' returned unchanged either way.
            If myResults.Status = Response.ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                          String.Format("Successfully created Plan Template Resource (Plan Template Id: {0}, Resource Id: {1}).", PlanTemplateResourceRef.PlanTemplateId, PlanTemplateResourceRef.ResourceId))
            Else
                ' The failure message uses the input ids rather than the new object's, which hold
                ' the same values at this point.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                          String.Format("Failed to create Plan Template Resource (Plan Template Id: {0}, Resource Id: {1}).", PlanTemplateRef.PlanTemplateId, ResourceRef.ResourceId))
            End If

        Catch exception As Exception
            ' Log
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                      String.Format("The exception {0} occurred while attempting to create a Plan Template Resource.", exception.Message))

            ' A fresh result replaces whatever Save may have returned, because the exception could
            ' have occurred before or after myResults was assigned.
            myResults = New Response.Result
            ' Code 1 marks a failure caught by this general handler. The database functions below
            ' use 2 for success and 3 for a SQL failure.
            myResults.SetResponse(Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            ' AdvancedErrors receives the stack trace rather than the message. The message goes
            ' only to the log entry above.
            myResults.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Plan Template Resource: {0}.", exception.StackTrace)
        End Try

        Return myResults
    End Function

    ''' <summary>
    ''' Loads one resource row for a template. The lookup uses the master template's id, but the
    ''' built object gets PlanTemplateRef's own id, so rows stored under the master come back keyed
    ''' to the requesting template. The object is returned through PlanTemplateResourceRef. When no
    ''' row is found, that reference is left as passed in while the result still reports success, so
    ''' a success status alone does not show that a row exists.
    ''' </summary>
    Friend Shared Function GetResource(ByRef PlanTemplateRef As PlanTemplate, ByVal ResourceId As Integer, ByRef PlanTemplateResourceRef As PlanTemplateResource) As Response.Result
        Dim myResults As New Response.Result

        ' The connection and reader are declared outside the Try so the Finally block can release
        ' them whichever path is taken.
        Dim conn As New SqlClient.SqlConnection()
        Dim dr As IDataReader = Nothing
        Dim rowsAffected As Integer
        Dim err As SqlClient.SqlError
        ' These locals hold one row's values until they are handed to the constructor in a single
        ' call.
        Dim planTemplateId As Integer
        Dim rowResourceId As Integer
        Dim allowStaticIps As Boolean
        Dim isPrimary As Boolean
        Dim collectBandwidth As Boolean
        Dim collectDiskspace As Boolean
        Dim resourceName As String
        Dim providerGuid As Guid
        Dim providerTypeCode As Integer
        Dim onlineServiceTypeCode As Integer
        Dim distributionType As Byte
        Dim isDistributedToPrimary As Boolean
        Dim isInUse As Boolean
        Dim creation As Date
        Dim modified As Date

        ' Log
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetResource", "Attempting to retrieve Plan Template Resource from the database.")

        ' The connection string is read before the Try, so an exception from HelmData is not
        ' caught here and reaches the caller.
        conn.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try
            conn.Open()

            ' Log
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetResource", _
                      String.Format("Executing stored procedure PlanTemplateResourceGet with parameters (@PlanTemplateId: {0}, @ResourceId: {1}).", _
                                    PlanTemplateRef.MasterTemplate.PlanTemplateId, ResourceId))

            ' The wrapper fills dr through its ByRef argument and returns a status number. Zero is
            ' the only value treated as success. Any other value leaves myResults exactly as
            ' constructed, with no SetResponse call.
            rowsAffected = Helm4DB.PlanTemplateResourceGet(conn, PlanTemplateRef.MasterTemplate.PlanTemplateId, ResourceId, dr)

            If rowsAffected = 0 Then
                ' Only the first row is read. Any further rows the procedure returns are ignored.
                If dr.Read Then
                    'populate the plantemplate instance
                    planTemplateId = PlanTemplateRef.PlanTemplateId
                    ' Each column is converted with CInt, CBool, CStr or CByte, so a DBNull in any
                    ' of them raises InvalidCastException. The SqlException handler below does not
                    ' catch that exception, so it leaves this function after the Finally block
                    ' runs.
                    rowResourceId = CInt(dr("ResourceId"))
                    allowStaticIps = CBool(dr("AllowStaticIPs"))
                    isPrimary = CBool(dr("IsPrimary"))
                    collectBandwidth = CBool(dr("CollectBandwidth"))
                    collectDiskspace = CBool(dr("CollectDiskspace"))
                    resourceName = CStr(dr("ResourceName"))
                    ' DirectCast requires the column to arrive already typed as a Guid. It does
                    ' not parse text.
                    providerGuid = DirectCast(dr("ProviderGuid"), Guid)
                    providerTypeCode = CInt(dr("ProviderTypeCode"))
                    onlineServiceTypeCode = CInt(dr("OnlineServiceTypeCode"))
                    ' CByte throws OverflowException for any value outside 0 to 255.
                    distributionType = CByte(dr("DistributionType"))
                    isDistributedToPrimary = CBool(dr("IsDistributedToPrimaryResource"))
                    isInUse = CBool(dr("IsInUse"))
                    ' Dates are stored as Long tick counts and rebuilt with their kind set to UTC.
                    ' One tick is 100 nanoseconds, so a stored 864000000000 becomes exactly one
                    ' day after DateTime.MinValue. A negative count, or one above
                    ' DateTime.MaxValue.Ticks, throws ArgumentOutOfRangeException.
                    creation = New Date(CLng(dr("CreationDate")), DateTimeKind.Utc)
                    modified = New Date(CLng(dr("LastModifiedDate")), DateTimeKind.Utc)

                    ' The arguments follow the order Create and GetResources also use: template
                    ' id, resource id, the four flags, name, provider, the two type codes,
                    ' distribution, the two usage flags, then the two dates.
                    PlanTemplateResourceRef = New PlanTemplateResource(planTemplateId, rowResourceId, allowStaticIps, isPrimary, collectBandwidth, collectDiskspace, resourceName, providerGuid, providerTypeCode, onlineServiceTypeCode, distributionType, isDistributedToPrimary, isInUse, creation, modified)

                    'close the data reader
                    dr.Close()
                End If

                ' Log
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetResource", "The stored procedure PlanTemplateResourceGet executed successfully.")

                ' Success is set even when Read found no row, because the test is on the
                ' procedure's return value only.
                myResults.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                    "storedprocedurename=PlanTemplateResourceGet")
            End If

        Catch sqlex As SqlClient.SqlException
            ' Log 
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetResource", _
                      "The stored procedure PlanTemplateResourceGet failed with the following exceptions...")

            ' Code 3 together with the procedure name is the SQL failure result shared by every
            ' database function in this class.
            myResults.SetResponse(Response.ResponseStatus.Failure, 3, _
                                  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                  "storedprocedurename=PlanTemplateResourceGet")

            ' Log errors run through all errors
            For Each err In sqlex.Errors
                ' A SqlException can hold several SqlError entries, and each one is logged on its
                ' own line with its procedure, number and message.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetResource", _
                          String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
            Next

            'add the exception description to the result object
            myResults.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Plan Template Resource (Plan Template Id: {0}), Resource Id: {1}) : {2}", _
                                                     PlanTemplateRef.MasterTemplate.PlanTemplateId, ResourceId, sqlex.StackTrace)
        Finally
            'close the data reader if applicable
            If (Not dr Is Nothing) Then
                ' The reader is disposed here as well as closed above, so it is released even when
                ' reading throws before the Close call.
                dr.Dispose()
            End If

            'close and dispose the connection if applicable
            If (conn.State = ConnectionState.Open) Then
                ' Close and Dispose run only if the connection reached the Open state. When Open
                ' itself failed, neither is called.
                conn.Close()
                conn.Dispose()
            End If
        End Try

        Return myResults

    End Function

    ''' <summary>
    ''' Loads every resource row for a template into the collection passed in. As in GetResource,
    ''' rows are queried by the master template's id and stamped with PlanTemplateRef's own id.
    ''' Objects are added to the existing collection without clearing it, so calling this twice on
    ''' the same collection adds each row twice.
    ''' </summary>
    Friend Shared Function GetResources(ByRef PlanTemplateRef As PlanTemplate, ByRef PlanTemplateResourcesRef As PlanTemplateResourceCollection) As Response.Result
        Dim myResults As New Response.Result

        Dim conn As New SqlClient.SqlConnection()
        Dim dr As IDataReader = Nothing
        ' One variable is reused across rows, but a new object is constructed for each row, so
        ' every item added is a distinct instance.
        Dim templateResource As PlanTemplateResource = Nothing
        Dim rowsAffected As Integer
        Dim err As SqlClient.SqlError
        Dim planTemplateId As Integer
        Dim rowResourceId As Integer
        Dim allowStaticIps As Boolean
        Dim isPrimary As Boolean
        Dim collectBandwidth As Boolean
        Dim collectDiskspace As Boolean
        Dim resourceName As String
        Dim providerGuid As Guid
        Dim providerTypeCode As Integer
        Dim onlineServiceTypeCode As Integer
        Dim distributionType As Byte
        Dim isDistributedToPrimary As Boolean
        Dim isInUse As Boolean
        Dim creation As Date
        Dim modified As Date

        ' Log
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetResources", "Attempting to retrieve Plan Template Resources from the database.")

        ' Same order as in GetResource: the connection string lookup sits outside the Try, so its
        ' failures are not caught here.
        conn.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try
            conn.Open()

            ' Log
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetResources", _
                      String.Format("Executing stored procedure PlanTemplateResourcesGet with parameters (@PlanTemplateId: {0}).", _
                                    PlanTemplateRef.MasterTemplate.PlanTemplateId))

            ' Zero from the wrapper means success. An empty result set still passes this test and
            ' leaves the collection unchanged.
            rowsAffected = Helm4DB.PlanTemplateResourcesGet(conn, PlanTemplateRef.MasterTemplate.PlanTemplateId, dr)

            If rowsAffected = 0 Then
                ' Rows are read until the reader is exhausted. If a conversion throws part way
                ' through, the rows already added stay in the collection.
                While dr.Read
                    'populate the plantemplate instance
                    planTemplateId = PlanTemplateRef.PlanTemplateId
                    ' Columns are read by name, so their order in the result set does not matter.
                    ' Each name must match a returned column, or the reader raises an exception.
                    rowResourceId = CInt(dr("ResourceId"))
                    allowStaticIps = CBool(dr("AllowStaticIPs"))
                    isPrimary = CBool(dr("IsPrimary"))
                    collectBandwidth = CBool(dr("CollectBandwidth"))
                    collectDiskspace = CBool(dr("CollectDiskspace"))
                    resourceName = CStr(dr("ResourceName"))
                    providerGuid = DirectCast(dr("ProviderGuid"), Guid)
                    providerTypeCode = CInt(dr("ProviderTypeCode"))
                    onlineServiceTypeCode = CInt(dr("OnlineServiceTypeCode"))
                    distributionType = CByte(dr("DistributionType"))
                    isDistributedToPrimary = CBool(dr("IsDistributedToPrimaryResource"))
                    isInUse = CBool(dr("IsInUse"))
                    creation = New Date(CLng(dr("CreationDate")), DateTimeKind.Utc)
                    modified = New Date(CLng(dr("LastModifiedDate")), DateTimeKind.Utc)

                    ' The constructor receives the same fields in the same order as in
                    ' GetResource.
                    templateResource = New PlanTemplateResource(planTemplateId, rowResourceId, allowStaticIps, isPrimary, collectBandwidth, collectDiskspace, resourceName, providerGuid, providerTypeCode, onlineServiceTypeCode, distributionType, isDistributedToPrimary, isInUse, creation, modified)

                    'add the plantemplate to the collection
                    PlanTemplateResourcesRef.Add(templateResource)
                End While

                'close the data reader
                dr.Close()

                ' Log
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetResources", "The stored procedure PlanTemplateResourcesGet executed successfully.")

                ' Reported as success whether zero rows or many were read.
                myResults.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                      "storedprocedurename=PlanTemplateResourcesGet")

            End If

        Catch sqlex As SqlClient.SqlException
            ' Log 
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetResources", _
                      "The stored procedure PlanTemplateResourcesGet failed with the following exceptions...")

            myResults.SetResponse(Response.ResponseStatus.Failure, 3, _
                                  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                  "storedprocedurename=PlanTemplateResourcesGet")

            ' Log errors run through all errors
            For Each err In sqlex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetResources", _
                          String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
            Next

            'add the exception description to the result object
            myResults.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Plan Template " & _
                                                     "Resources (Plan Template Id: {0}): {1}", PlanTemplateRef.MasterTemplate.PlanTemplateId, sqlex.StackTrace)
        Finally
            'close the data reader if applicable
            If (Not dr Is Nothing) Then
                ' The reader is disposed whether the loop finished, threw or was never entered.
                dr.Dispose()
            End If

            'close and dispose the connection if applicable
            If (conn.State = ConnectionState.Open) Then
                conn.Close()
                conn.Dispose()
            End If
        End Try

        Return myResults
    End Function

    ''' <summary>
    ''' Writes an object according to its state. IsNew selects PlanTemplateResourceAdd; otherwise
    ''' IsDirty selects PlanTemplateResourceUpdate. An object with neither flag set is not written,
    ''' and the result is returned as constructed. After a zero return from either procedure, both
    ''' flags are cleared and the object's Key is placed in the result. On a SQL error the flags
    ''' stay set, so a later call attempts the same operation again.
    ''' </summary>
    Friend Shared Function Save(ByRef PlanTemplateResourceRef As PlanTemplateResource) As Response.Result
        Dim myResults As New Response.Result
        Dim conn As New SqlClient.SqlConnection()
        ' Builds a readable copy of the parameter values for the debug log only. The procedure
        ' receives the values directly.
        Dim strParams As New StringBuilder()
        Dim rowsAffected As Integer
        Dim newid As Integer
        Dim err As SqlClient.SqlError

        ' check if the object is marked new
        If PlanTemplateResourceRef.IsNew Then
            ' Log
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                      "Attempting to save Plan Template Resource data to the database.")

            ' The connection string is read only inside a branch that will use it, so an object
            ' with neither flag set never touches HelmData.
            conn.ConnectionString = HelmData.GetInstance.GetConnStr()

            Try
                ' Booleans format as True or False and the date as its raw tick count, matching
                ' what the procedure receives.
                strParams.AppendFormat("(@PlanTemplateId: {0}, @ResourceId: {1}, ", PlanTemplateResourceRef.PlanTemplateId, PlanTemplateResourceRef.ResourceId)
                strParams.AppendFormat("@IsPrimary: {0}, @AllowStaticIPs: {1}, ", PlanTemplateResourceRef.IsPrimary, PlanTemplateResourceRef.AllowStaticIPs)
                strParams.AppendFormat("@CollectBandwidth: {0}, @CollectDiskspace: {1}, ", PlanTemplateResourceRef.IsBandwidthCollected, PlanTemplateResourceRef.IsDiskspaceCollected)
                ' On add, only the creation date is sent. The last-modified value is not passed to
                ' PlanTemplateResourceAdd.
                strParams.AppendFormat("@CreationDate: {0})", PlanTemplateResourceRef.CreationDateUTC.Ticks)

                ' open the connection
                conn.Open()

                ' Log
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                          String.Format("Executing stored procedure PlanTemplateResourceAdd with parameters {0}.", strParams.ToString))

                ' execute the stored procedure
                rowsAffected = Helm4DB.PlanTemplateResourceAdd(conn, _
                                                          PlanTemplateResourceRef.PlanTemplateId, _
                                                          PlanTemplateResourceRef.ResourceId, _
                                                          PlanTemplateResourceRef.AllowStaticIPs, _
                                                          PlanTemplateResourceRef.IsPrimary, _
                                                          PlanTemplateResourceRef.IsBandwidthCollected, _
                                                          PlanTemplateResourceRef.IsDiskspaceCollected, _
                                                          PlanTemplateResourceRef.CreationDateUTC.Ticks, _
                                                          newid)

                ' test the result
                If rowsAffected = 0 Then
                    ' Log
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                              "The stored procedure PlanTemplateResourceAdd executed successfully.")

                    ' set the results
                    myResults.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                          "storedprocedurename=PlanTemplateResourceAdd")

                    ' Return the new key
                    myResults.SetString(PlanTemplateResourceRef.Key)

                    ' set the object state
                    PlanTemplateResourceRef.IsNew = False

                    ' set the object state
                    PlanTemplateResourceRef.IsDirty = False
                End If

            Catch sqlex As SqlClient.SqlException
                ' Log 
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                          "The stored procedure PlanTemplateResourceAdd failed with the following exceptions...")

                ' The IsNew flag is left set on this path, so the object still takes the add
                ' branch next time.
                myResults.SetResponse(Response.ResponseStatus.Failure, 3, _
                                      "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                      "storedprocedurename=PlanTemplateResourceAdd")

                ' Log errors run through all errors
                For Each err In sqlex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                              String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
                Next

                ' add the exception description to the result object
                myResults.AdvancedErrors = String.Format("An exception occurred while attempting to add a Plan Template Resource: {0}", sqlex.StackTrace)
            Finally
                ' close the connection if applicable
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try
        ElseIf PlanTemplateResourceRef.IsDirty Then
            ' Log
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                      "Attempting to save Plan Template Resource data to the database.")

            ' The update path repeats the add path step for step. It differs only in the procedure
            ' called and in sending LastModifiedDateUTC instead of the creation date.
            conn.ConnectionString = HelmData.GetInstance.GetConnStr()

            Try
                strParams.AppendFormat("(@PlanTemplateId: {0}, @ResourceId: {1}, ", PlanTemplateResourceRef.PlanTemplateId, PlanTemplateResourceRef.ResourceId)
                strParams.AppendFormat("@AllowStaticIPs: {0}, @IsPrimary: {1}, ", PlanTemplateResourceRef.AllowStaticIPs, PlanTemplateResourceRef.IsPrimary)
                strParams.AppendFormat("@CollectBandwidth: {0}, @CollectDiskspace: {1}, ", PlanTemplateResourceRef.IsBandwidthCollected, PlanTemplateResourceRef.IsDiskspaceCollected)
                ' The object's current LastModifiedDateUTC is sent as is. This function does not
                ' set it to the current time.
                strParams.AppendFormat("@LastModifiedDate: {0})", PlanTemplateResourceRef.LastModifiedDateUTC.Ticks)

                'open the connection
                conn.Open()

                ' Log
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                          String.Format("Executing stored procedure PlanTemplateResourceUpdate with parameters {0}.", strParams.ToString))

                'execute the stored procedure
                rowsAffected = Helm4DB.PlanTemplateResourceUpdate(conn, _
                                                             PlanTemplateResourceRef.PlanTemplateId, _
                                                             PlanTemplateResourceRef.ResourceId, _
                                                             PlanTemplateResourceRef.AllowStaticIPs, _
                                                             PlanTemplateResourceRef.IsPrimary, _
                                                             PlanTemplateResourceRef.IsBandwidthCollected, _
                                                             PlanTemplateResourceRef.IsDiskspaceCollected, _
                                                             PlanTemplateResourceRef.LastModifiedDateUTC.Ticks, _
                                                             newid)

                'test the result
                If rowsAffected = 0 Then
                    ' Log
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                              "The stored procedure PlanTemplateResourceUpdate executed successfully.")

                    ' set the results
                    myResults.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                          "storedprocedurename=PlanTemplateResourceUpdate")

                    ' Return the new key
                    myResults.SetString(PlanTemplateResourceRef.Key)

                    ' set the object state
                    PlanTemplateResourceRef.IsNew = False

                    ' set the object state
                    PlanTemplateResourceRef.IsDirty = False
                End If

            Catch sqlex As SqlClient.SqlException
                ' Log 
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                          "The stored procedure PlanTemplateResourceUpdate failed with the following exceptions...")

                ' IsDirty is left set on this path, so the object still takes the update branch
                ' next time.
                myResults.SetResponse(Response.ResponseStatus.Failure, 3, _
                                      "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                      "storedprocedurename=PlanTemplateResourceUpdate")

                ' Log errors run through all errors
                For Each err In sqlex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                              String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
                Next

                ' add the exception description to the result object
                myResults.AdvancedErrors = String.Format("An exception occurred while attempting to update a Plan Template Resource: {0}", sqlex.StackTrace)
            Finally
                ' close the connection if applicable
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try
        End If

        ' The result is unset at this point when the object was neither new nor dirty.
        Return myResults
    End Function

    ''' <summary>
    ''' Removes one template-resource pair, identified by the object's PlanTemplateId and
    ''' ResourceId. The object's IsNew and IsDirty flags are not changed. On success, its Key is
    ''' placed in the result.
    ''' </summary>
    Friend Shared Function Delete(ByRef PlanTemplateResourceRef As PlanTemplateResource) As Response.Result
        Dim myResults As New Response.Result
        Dim conn As New SqlClient.SqlConnection()
        Dim rowsAffected As Integer
        Dim newid As Integer
        Dim err As SqlClient.SqlError

        ' Log
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                      "Attempting to delete Plan Template Resource from the database.")

        conn.ConnectionString = HelmData.GetInstance.GetConnStr()

        ' Exceptions other than SqlException, such as one from a null reference argument, are not
        ' caught here and leave after the Finally block.
        Try
            'open the connection
            conn.Open()

            ' Log
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                       String.Format("Executing stored procedure PlanTemplateResourceDelete with parameters (@PlanTemplateId: {0}, @ResourceId: {1}).", _
                                     PlanTemplateResourceRef.PlanTemplateId, PlanTemplateResourceRef.ResourceId))

            'execute the stored procedure
            rowsAffected = Helm4DB.PlanTemplateResourceDelete(conn, PlanTemplateResourceRef.PlanTemplateId, PlanTemplateResourceRef.ResourceId, newid)

            'test the result
            If rowsAffected = 0 Then
                ' Log
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                          "The stored procedure PlanTemplateResourceDelete executed successfully.")

                ' set the results
                myResults.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                      "storedprocedurename=PlanTemplateResourceDelete")

                ' Return the key
                myResults.SetString(PlanTemplateResourceRef.Key)

            End If

        Catch sqlex As SqlClient.SqlException
            ' Log 
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                      "The stored procedure PlanTemplateResourceDelete failed with the following exceptions...")

            myResults.SetResponse(Response.ResponseStatus.Failure, 3, _
                                  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                  "storedprocedurename=PlanTemplateResourceDelete")

            ' log errors run through all errors
            For Each err In sqlex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                        String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
            Next

            'add the exception description to the result object
            myResults.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Plan Template Resource " & _
                                                     "(Plan Template Id: {0}, Resource Id: {1}): {2}", _
                                                     PlanTemplateResourceRef.PlanTemplateId, PlanTemplateResourceRef.ResourceId, sqlex.StackTrace)
        Finally
            ' close and dispose the connection if applicable
            If (conn.State = ConnectionState.Open) Then
                conn.Close()
                conn.Dispose()
            End If
        End Try

        Return myResults
    End Function

    ''' <summary>
    ''' Removes every resource assignment for the given template id in one procedure call. The id is
    ''' used as given, not resolved to a master template as in the read functions. Unlike Delete,
    ''' this function places no key in the result.
    ''' </summary>
    Friend Shared Function DeleteAll(ByVal PlanTemplateId As Integer) As Response.Result
        Dim myResults As New Response.Result
        Dim conn As New SqlClient.SqlConnection()
        Dim rowsAffected As Integer
        Dim newid As Integer
        Dim err As SqlClient.SqlError

        ' Log
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", _
                      "Attempting to delete all Plan Template Resources for the specified " & _
                      "Plan Template from the database.")

        ' As in the other functions, a failure while reading the connection string happens outside
        ' the Try and is not turned into a Failure result.
        conn.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try
            'open the connection
            conn.Open()

            ' Log
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", _
                       String.Format("Executing stored procedure PlanTemplateResourcesDelete with parameters (@PlanTemplateId: {0}).", _
                                     PlanTemplateId))

            'execute the stored procedure
            rowsAffected = Helm4DB.PlanTemplateResourcesDelete(conn, PlanTemplateId, newid)

            'test the result
            If rowsAffected = 0 Then
                ' Log
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", _
                          "The stored procedure PlanTemplateResourcesDelete executed successfully.")

                ' set the results
                myResults.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                      "storedprocedurename=PlanTemplateResourcesDelete")
            End If

        Catch sqlex As SqlClient.SqlException
            ' Log 
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", _
                      "The stored procedure PlanTemplateResourcesDelete failed with the following exceptions...")

            myResults.SetResponse(Response.ResponseStatus.Failure, 3, _
                                  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                  "storedprocedurename=PlanTemplateResourcesDelete")

            ' log errors run through all errors
            For Each err In sqlex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", _
                                        String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
            Next

            'add the exception description to the result object
            myResults.AdvancedErrors = String.Format("An exception occurred while attempting to delete Plan Template Resources " & _
                                                     "for Plan Template Id {0}: {1}", _
                                                     PlanTemplateId, sqlex.StackTrace)
        Finally
            ' close and dispose the connection if applicable
            If (conn.State = ConnectionState.Open) Then
                ' The connection is closed and disposed only if it was opened, the same rule the
                ' other functions follow.
                conn.Close()
                conn.Dispose()
            End If
        End Try

        Return myResults
    End Function

#End Region

End Class
