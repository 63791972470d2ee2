#Region " Imports "

Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Text
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

#End Region

#Region " ResultCacheEngine Class "

'''<summary>
''' This class is the Result Cache Engine.
'''</summary>
Friend NotInheritable Class ResultCacheEngine

#Region " Class Constants "

  '''<value>The name of this class.</value>
  Private Const ClassName As String = "ResultCacheEngine"

#End Region

#Region " Constructors "

  '''<summary>
  ''' This is the class constructor.
  '''</summary>
  Shared Sub New()
    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

  End Sub


#End Region

#Region " Internal Methods "
  
  ''' <summary>
  ''' This method will try to get the cache from the database based on the combination of the 
  ''' ServiceId, ServiceExtensionId, ExtensionGuid, and Version from the Task.  Once it is
  ''' retrieved, as well as the time is checked, the data is converted into a Result object
  ''' that is returned in the CacheRef.
  ''' </summary>
  ''' <param name="TaskRef">The Task to retrieve the cache for.</param>
  ''' <param name="CacheRef">The Result retrieved from the cache.</param>
  Friend Shared Function GetCache(ByRef TaskRef As Task, ByRef CacheRef As Result) As Result

    ' Response is only given a status by SetResponse. If ResultCacheGet returns a non-zero code
    ' without throwing, Response goes back without SetResponse having been called.
    Dim Response As New Result
    ' The connection is opened, closed and disposed within this call only. The Finally block
    ' closes and disposes it only when its state is Open.
    Dim HelmDB As New SqlConnection
    Dim DataResults As IDataReader = Nothing
    Dim ResultCacheDoc As XmlDocument = Nothing
    Dim Parameters As New StringBuilder
    Dim ReturnVal As Int32

    ' Log the fact that we are trying to retrieve.
    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetCache", "Attempting to retrieve a Cached Result from the database.")

    ' Setup the connection string.
    HelmDB.ConnectionString = HelmData.GetInstance.GetConnStr()

    ' Only SqlException is caught here. Any other exception, including one from reading the
    ' task's properties, propagates to the caller.
    Try

      ' Build a string for the parameters used in the stored procedure.
      Parameters.AppendFormat("(@ServiceId: {0}, @ServiceExtensionId: {1}, ", TaskRef.ServiceId, TaskRef.ServiceExtensionId)
      ' The logged parameter list leaves out TaskRef.Parameters, although that string is passed
      ' to ResultCacheGet as part of the lookup.
      Parameters.AppendFormat("@ExtensionGuid: {0}, @Version: {1}, ", TaskRef.ServerExtensionGuid, TaskRef.Version)
      Parameters.AppendFormat("@ServerId: {0}, @MethodName: {1}, ", TaskRef.TargetServer.ServerId, TaskRef.CommandName)
      ' This logs the unscaled CachePeriod setting. The stored procedure receives the scaled
      ' Int64 value computed in the call below.
      Parameters.AppendFormat("@CachePeriod: {0})", SystemSetting.CachePeriod)

      ' Open the connection
      HelmDB.Open()

      ' Log that we will be executing the stored procedure.
      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetCache", String.Format("Executing stored procedure ResultCacheGet with parameters {0}.", Parameters.ToString))

      ' Run the stored procedure.
      ReturnVal = Helm4DB.ResultCacheGet(HelmDB, TaskRef.ServiceId, TaskRef.ServiceExtensionId, TaskRef.ServerExtensionGuid, TaskRef.Version, TaskRef.TargetServer.ServerId, TaskRef.CommandName, TaskRef.Parameters.ToString, CLng(SystemSetting.CachePeriod * 35999687500D), DataResults)

      ' Check the return code for success.
      If ReturnVal = 0 Then

        ' Get the first (i.e. only) row in the data reader.
        If DataResults.Read Then

          ' Build the xml document.
          ResultCacheDoc = New XmlDocument()

          ' If the stored XML is corrupt, CacheRef keeps the value it had on entry. Retrieve
          ' passes Nothing, so it sees a missing CacheRef and treats the task as a miss. Outside
          ' this inner block, an empty reader also leaves CacheRef untouched and still ends with
          ' a Success response.
          Try
            ' We use a try catch here in case the xml fragment in the database
            ' is corrupt.
            ResultCacheDoc.LoadXml(CStr(DataResults.Item("Data")))

            ' Convert The Result Cache into the CacheRef.
            CacheRef = Result.DeserializeResultFromXml(ResultCacheDoc.DocumentElement)

          Catch ex As XmlException

            ' Log the Exception.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetCache", String.Format("The exception {0} occurred while attempting to convert the Result Cache.", ex.Message))

            ' An error with some portion of the message occurred.
            Response.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

            ' Set the Help Desk ID so that customer's know what to reference.
            Response.AdvancedErrors = String.Format("An exception occurred while attempting to convert the Result Cache: {0}", ex.StackTrace)

            ' Return the failure response.
            Return Response

          End Try

          ' Close the data reader.
          DataResults.Close()

        End If

        ' Log success of running the stored procedure.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetCache", "The stored procedure ResultCacheGet executed successfully.")

        ' Set the response to be successful.
        Response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ResultCacheGet")

      End If

    Catch ex As SqlException

      ' Log the SqlException.
      Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetCache", "The stored procedure ResultCacheGet failed with the following exceptions...")

      ' An error with the retrieval occurred.
      Response.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ResultCacheGet")

      ' Log the SqlException.
      For Each Err As SqlError In ex.Errors

        ' Log Information
        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetCache", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", Err.Procedure, Err.Number, Err.Message))
      Next

      ' Set the Help Desk ID so that customer's know what to reference.
      Response.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve the Cached Result: {0}", ex.StackTrace)

    Finally

      ' Free up resources.
      If DataResults IsNot Nothing Then DataResults.Dispose()

      ' Make sure that the Database connection is closed and disposed.
      If HelmDB.State = ConnectionState.Open Then
        ' Close and Dispose are both inside the State check, so a connection that never reached
        ' Open is not disposed here.
        HelmDB.Close()
        HelmDB.Dispose()
      End If

    End Try

    ' Return the response.
    Return Response

  End Function

  ''' <summary>
  ''' This method adds the Data to the Result Cache.
  ''' </summary>
  ''' <param name="TasksRef">Singleton TaskCollection instance.</param>
  ''' <param name="ResultRef">Singleton Result instance.</param>
  Friend Shared Sub UpdateCache(ByRef TasksRef As TaskCollection, ByRef ResultRef As Result)

    ' CacheResponse is not reset for each result or task. It keeps the last Add or Delete
    ' response until another one replaces it. It stays Nothing if no matching result was marked
    ' "cache" or "corrupt".
    Dim CurrentResult As Result = Nothing
    Dim CacheResponse As Result = Nothing

    ' The walk starts with ResultRef itself and then moves through ResultRef.NextChild until
    ' NextChild returns Nothing. ResetPointers is called before the walk so that NextChild is
    ' driven from the start of the children.
    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateCache", "Attempting to update the Result Cache.")

    ' Get the Result Cache update from the result and save that to the database.
    ResultRef.ResetPointers()
    ' The root result is processed as the first entry, before any of its children.
    CurrentResult = ResultRef

    ' Save any updates to Cache.
    Do

      ' Run through all of the tasks in turn to find the task that matches the current result.
      For Each CurrentTask As Task In TasksRef

        ' Matching uses String.Compare with ignoreCase False and the invariant culture, so a
        ' task and a result must have keys equal including letter case. A result flagged both
        ' "cache" and "corrupt" is only added, never deleted.
        If String.Compare(CurrentTask.Key, CurrentResult.Key, False, Globalization.CultureInfo.InvariantCulture) = 0 Then

          ' if we have a cache with data
          If CurrentResult.GetBoolean("cache") Then

            ' Add to the cache.
            CacheResponse = Add(CurrentTask, CurrentResult)

          ElseIf CurrentResult.GetBoolean("corrupt") Then

            ' Delete the corrupt data from the result cache.
            CacheResponse = Delete(CurrentTask)

          End If

          ' If Our Cache isn't available probably due to a missing table during initial uninstall then
          ' log that data caching has failed.
          If CacheResponse IsNot Nothing AndAlso CacheResponse.Status <> ResponseStatus.Success Then

            ' Exit For leaves only the task loop. The check after the loop then stops the walk
            ' over the remaining child results.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateCache", "Failed to update the Result Cache.")

            ' Get out of the loop to avoid many more pointless attempts, the result will be flushed without caching.
            Exit For

          End If

        End If

      Next CurrentTask

      ' If we failed to save then there is no point attempting to save more cache data for
      ' this result.
      If CacheResponse Is Nothing OrElse CacheResponse.Status = ResponseStatus.Success Then

        ' The walk continues while the last response is Nothing or Success.
        CurrentResult = ResultRef.NextChild

      Else

        ' If we failed to save then get out of cache saving, the result will get flushed without
        ' including cache data.
        CurrentResult = Nothing

      End If

    Loop Until CurrentResult Is Nothing

  End Sub

  ''' <summary>
  ''' This method will try to save a result to the Result Cache.
  ''' It checks for any sort of failure and if it occurs, a Response is returned 
  ''' with the status set accordingly.
  ''' </summary>
  ''' <param name="TaskRef">The Task that the result belongs to.</param>
  ''' <param name="ResultRef">The Result to save to the cache.</param>
  Friend Shared Function Add(ByRef TaskRef As Task, ByRef ResultRef As Result) As Result

    ' As in GetCache, a non-zero return code without an exception leaves Response without
    ' SetResponse being called.
    Dim Response As New Result
    Dim HelmDB As New SqlConnection
    Dim Parameters As New StringBuilder
    ' The time is read once, so CreationDate and LastModifiedDate get the same tick value, for
    ' example both 635000000000000000.
    Dim CurrentTime As DateTime = DateTime.UtcNow
    Dim ReturnVal As Int32
    Dim Id As Int32 = 0

    ' Log the fact that we are trying to save.
    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Add", "Attempting to save Result Cache data to the database.")

    ' Setup the connection string.
    HelmDB.ConnectionString = HelmData.GetInstance.GetConnStr()

    ' Only SqlException is caught. An exception from Result.SerializeResultToXml propagates out
    ' of Add and out of UpdateCache.
    Try

      ' Open the connection
      HelmDB.Open()

      ' Build a string for the parameters used in the stored procedure.
      Parameters.AppendFormat("(@ServiceId: {0}, @ServiceExtensionId: {1}, ", TaskRef.ServiceId, TaskRef.ServiceExtensionId)
      Parameters.AppendFormat("@ExtensionGuid: {0} @Version: {1}, ", TaskRef.ServerExtensionGuid, TaskRef.Version)
      Parameters.AppendFormat("@ServerId: {0}, @MethodName: {1}, ", TaskRef.TargetServer.ServerId, TaskRef.CommandName)
      ' The logged list shows "Unavailable" for @ParameterList and @Data. The real parameter
      ' string and the serialized result XML are passed to the procedure but never written to
      ' the log.
      Parameters.AppendFormat("@ParameterList: {0}, @Data: {1}, ", "Unavailable", "Unavailable")
      Parameters.AppendFormat("@CreationDate: {0}, @LastModifiedDate: {1})", CurrentTime.Ticks, CurrentTime.Ticks)

      ' Log that we will be executing the stored procedure.
      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Add", String.Format("Executing stored procedure ResultCacheUpdate with parameters {0}.", Parameters.ToString))

      ' Run the stored procedure.
      ReturnVal = Helm4DB.ResultCacheUpdate(HelmDB, TaskRef.ServiceId, TaskRef.ServiceExtensionId, TaskRef.ServerExtensionGuid, TaskRef.Version, TaskRef.TargetServer.ServerId, TaskRef.CommandName, TaskRef.Parameters.ToString, Result.SerializeResultToXml(ResultRef).OuterXml, CurrentTime.Ticks, CurrentTime.Ticks, Id)

      ' Check the return code for success.
      If ReturnVal = 0 Then

        ' Log success of running the stored procedure.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Add", "The stored procedure ResultCacheUpdate executed successfully.")

        ' Set the response to be successful.
        Response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ResultCacheUpdate")

      End If

    Catch ex As SqlException

      ' Log the SqlException.
      Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Add", "The stored procedure ResultCacheUpdate failed with the following exceptions...")

      ' An error with the save occurred.
      Response.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ResultCacheUpdate")

      ' Log the SqlException.
      For Each Err As SqlError In ex.Errors

        ' Log Information
        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Add", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", Err.Procedure, Err.Number, Err.Message))
      Next

      ' Set the Help Desk ID so that customer's know what to reference.
      Response.AdvancedErrors = String.Format("An exception occurred while attempting to update the Result Cache: {0}", ex.StackTrace)

    Finally

      ' Make sure that the Database connection is closed and disposed.
      If HelmDB.State = ConnectionState.Open Then
        ' The connection is closed and disposed only when it reached the Open state.
        HelmDB.Close()
        HelmDB.Dispose()
      End If

    End Try

    ' Return the response.
    Return Response

  End Function

  ''' <summary>
  ''' This method returns a complete cached Result for a collection of Tasks.  It calls GetCache
  ''' to try and get a Cached Result for each Task.  If a Cached Result is not found for any
  ''' Task then it returns nothing, indicating that a successful cache retrieval was not
  ''' completed.
  ''' </summary>
  ''' <param name="TasksRef">Singleton TaskCollection instance.</param>
  ''' <returns>A complete Result for the collection of tasks if a Cached Result for
  ''' each task was found, otherwise nothing.</returns>
  Friend Shared Function Retrieve(ByRef TasksRef As TaskCollection) As Result

    Dim CacheResult As Result = Nothing
    Dim ConsolidatedResult As Result = Nothing
    ' A task counts here only when GetCache succeeded and returned a Result. With an empty
    ' TasksRef, 0 equals Count, so the method returns ConsolidatedResult, which is still
    ' Nothing.
    Dim SuccessfulTasks As Integer = 0
    Dim GetCacheResponse As Result = Nothing

    ' The loop stops at the first miss, so SuccessfulTasks equals TasksRef.Count only when every
    ' task was served from the cache.
    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Retrieve", "Attempting to retrieve from the Result Cache.")

    ' Check to see if there are any results available in the cache.
    For Each CurrentTask As Task In TasksRef

      ' Clear any result from a previous task.
      CacheResult = Nothing

      ' Get the Cache for this task.
      GetCacheResponse = GetCache(CurrentTask, CacheResult)

      ' Check to see if we retrieved a result from the result cache.
      If GetCacheResponse.Status = ResponseStatus.Success AndAlso Not CacheResult Is Nothing Then

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Retrieve", String.Format("Successfully retrieved from the Result Cache for Task Id {0}.", CurrentTask.TaskId))

        ' If there is no consolidated result then use the first child.
        If SuccessfulTasks = 0 Then
          ' The first cached Result becomes the root that is returned. Every later task's Result
          ' is appended to it as a child, so the root object itself is changed.
          ConsolidatedResult = CacheResult
        Else
          ConsolidatedResult.AppendChild(CacheResult)
        End If

        SuccessfulTasks += 1

      Else

        ' Later tasks are not queried once one misses, because a partial set is discarded below
        ' anyway.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Retrieve", String.Format("Failed To retrieve from the Result Cache for Task Id {0}.", CurrentTask.TaskId))

        ' If one fails then there is no point attempting to get more cache data.
        Exit For

      End If

    Next CurrentTask


    ' All Tasks must obtain a cache record for us to use the cache.
    If SuccessfulTasks = TasksRef.Count Then

      ' The order of children follows the enumeration order of TasksRef.
      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Retrieve", "Successfully retrieved from the Result Cache.")
      ' Return the Result from the cache.
      Return ConsolidatedResult

    Else

      ' Results that were already appended to the first cached Result are dropped with it.
      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Retrieve", "Faile to retrieve from the Result Cache.")
      ' If not all Tasks obtained a cache record we cannot consolidate the cache for
      ' different servers into a single cached result.
      Return Nothing

    End If

  End Function

  ''' <summary>
  ''' This method will try to delete a result from the Result Cache.
  ''' It checks for any sort of failure and if it occurs, a Response is returned 
  ''' with the status set accordingly.
  ''' </summary>
  ''' <param name="TaskRef">The Task whose cached result is deleted.</param>
  Friend Shared Function Delete(ByRef TaskRef As Task) As Result

    ' A non-zero return code without an exception leaves Response without SetResponse being
    ' called.
    Dim Response As New Result
    Dim HelmDB As New SqlConnection
    Dim Parameters As New StringBuilder
    Dim CurrentTime As DateTime = DateTime.UtcNow
    Dim ReturnVal As Int32
    Dim Id As Int32 = 0

    ' Log the fact that we are trying to delete.
    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete Result Cache data from the database.")

    ' Setup the connection string.
    HelmDB.ConnectionString = HelmData.GetInstance.GetConnStr()

    ' Only SqlException is caught. Other exceptions propagate to UpdateCache.
    Try

      ' Open the connection
      HelmDB.Open()

      ' Build a string for the parameters used in the stored procedure.
      Parameters.AppendFormat("(@ServiceId: {0}, @ServiceExtensionId: {1}, ", TaskRef.ServiceId, TaskRef.ServiceExtensionId)
      ' Unlike GetCache and Add, no command name and no parameter string are passed to
      ' ResultCacheDelete. The call is therefore not narrowed to one command or one parameter
      ' set from this side.
      Parameters.AppendFormat("@ExtensionGuid: {0} @Version: {1}, ", TaskRef.ServerExtensionGuid, TaskRef.Version)
      Parameters.AppendFormat("@ServerId: {0})", TaskRef.TargetServer.ServerId)

      ' Log that we will be executing the stored procedure.
      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure ResultCacheDelete with parameters {0}.", Parameters.ToString))

      ' Run the stored procedure.
      ReturnVal = Helm4DB.ResultCacheDelete(HelmDB, TaskRef.ServiceId, TaskRef.ServiceExtensionId, TaskRef.ServerExtensionGuid, TaskRef.Version, TaskRef.TargetServer.ServerId, Id)

      ' Check the return code for success.
      If ReturnVal = 0 Then

        ' Log success of running the stored procedure.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure ResultCacheDelete executed successfully.")

        ' Set the response to be successful.
        Response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ResultCacheDelete")

      End If

    Catch ex As SqlException

      ' Log the SqlException.
      Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure ResultCacheDelete failed with the following exceptions...")

      ' An error with the delete occurred.
      Response.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ResultCacheDelete")

      ' Log the SqlException.
      For Each Err As SqlError In ex.Errors

        ' Log Information
        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", Err.Procedure, Err.Number, Err.Message))
      Next

      ' Set the Help Desk ID so that customer's know what to reference.
      Response.AdvancedErrors = String.Format("An exception occurred while attempting to delete the Result Cache: {0}", ex.StackTrace)

    Finally

      ' Make sure that the Database connection is closed and disposed.
      If HelmDB.State = ConnectionState.Open Then
        ' The connection is closed and disposed only when it reached the Open state.
        HelmDB.Close()
        HelmDB.Dispose()
      End If

    End Try

    ' Return the response.
    Return Response

  End Function


#End Region

End Class 'ResultCacheEngine

#End Region
