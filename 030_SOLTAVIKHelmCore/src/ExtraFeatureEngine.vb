' Provides shared database operations for Extra Feature records: creating one, reading them by
' plan and template, by account role or by identity, saving inserts or updates, deleting, and
' linking or unlinking account roles. Every method except Create follows one pattern: open a fresh
' SqlConnection with the string from Data.HelmData, call one Helm4DB stored-procedure wrapper, map
' any returned reader rows into ExtraFeature or AccountRole objects, and record the outcome in a
' Response.Result. Results come back as the return value, while objects and collections come back
' through ByRef parameters the caller supplies. A SqlException becomes a Failure result with one
' log line per SQL error, and Create alone catches every exception type. Save chooses between
' insert and update from the object's IsNew and IsDirty flags. It clears those flags after a
' successful insert, and after an update only when the object is exactly an ExtraFeature.
Imports SOLTAVIK.Helm.Response

''' <summary>
''' Extra Feature Engine
''' </summary>
Friend NotInheritable Class ExtraFeatureEngine

#Region "Fields & Constants"

    ''' <summary>
    ''' Class name.
    ''' </summary>
    ''' <remarks></remarks>
    Private Const ClassName As String = "ExtraFeatureEngine"

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Constructor.
    ''' </summary>
    ''' <remarks></remarks>
    Shared Sub New()

        ' Shared constructor: it runs once, before the first use of any Shared member, so this
        ' debug line appears a single time per application domain rather than on every call.
        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        ' Nothing is initialised here because the class keeps no shared state beyond the ClassName
        ' constant used in log calls.
        Return

    End Sub

#End Region

#Region "Methods"

#Region "Modify Methods"

    ''' <summary>
    ''' Creates an Extra Feature.
    ''' </summary>
    ''' <param name="PlanId">Plan Id.</param>
    ''' <param name="PlanTemplateId">Plan Template Id.</param>
    ''' <param name="Name">Name.</param>
    ''' <param name="Description">Description.</param>
    ''' <param name="IsAvailable">Is Available.</param>
    ''' <param name="StartDate">Start Date.</param>
    ''' <param name="EndDate">End Date.</param>
    ''' <param name="IsAvailableToAllRoles">Is Available To All Roles.</param>
    ''' <param name="AdditionTemplateId">Addition Template Id.</param>
    ''' <param name="DeletionTemplateId">Deletion Template Id.</param>
    ''' <param name="ExtraFeatureRef">An Extra Feature returned by reference.</param>
    ''' <returns>A Result object.</returns>
    ''' <remarks></remarks>
    Friend Shared Function Create(ByVal PlanId As Integer, _
                                  ByVal PlanTemplateId As Integer, _
                                  ByVal Name As String, _
                                  ByVal Description As String, _
                                  ByVal IsAvailable As Boolean, _
                                  ByVal StartDate As Long, _
                                  ByVal EndDate As Long, _
                                  ByVal IsAvailableToAllRoles As Boolean, _
                                  ByVal AdditionTemplateId As Integer, _
                                  ByVal DeletionTemplateId As Integer, _
                                  ByRef ExtraFeatureRef As ExtraFeature) As Response.Result

        ' Starts as Nothing. It is filled either by the object's own Save call or by the catch
        ' block below, and is then returned as is.
        Dim theResult As Response.Result = Nothing
        ' Captured once so that the creation and last-modified timestamps passed to the
        ' constructor are identical. Two separate UtcNow reads could differ by a few ticks.
        Dim currentDate As DateTime = DateTime.UtcNow

        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create an Extra Feature.")

        Try
            ' The identity argument is -1 here, whereas the reader methods pass the stored
            ' ExtraFeatureId. The object is assigned to the ByRef parameter before saving, so the
            ' caller holds it even if Save fails or throws; if the constructor throws, the
            ' parameter keeps its previous value.
            ExtraFeatureRef = New ExtraFeature(-1, PlanId, _
                                PlanTemplateId, _
                                Name, Description, _
                                IsAvailable, _
                                StartDate, _
                                EndDate, _
                                IsAvailableToAllRoles, _
                                AdditionTemplateId, DeletionTemplateId, _
                                currentDate, currentDate)

            ' Persistence is left to the ExtraFeature instance. The Result it returns becomes this
            ' method's Result unchanged, including its status and any integer it carries.
            theResult = ExtraFeatureRef.Save()
            ' Only the log message depends on the status. The Result itself is passed through
            ' unchanged in both branches.
            If theResult.Status = Response.ResponseStatus.Success Then
                ' On success, the object's ExtraFeatureId and Name are read back for the log line.
                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                    String.Format("Successfully created Extra Feature (Identity: {0}, Name: {1}).", ExtraFeatureRef.ExtraFeatureId, ExtraFeatureRef.Name))
            Else
                ' On failure, the Name argument is logged rather than the object's property.
                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                    String.Format("Failed to create Extra Feature (Name: {0}).", Name))
            End If

        Catch ex As Exception
            ' Unlike the other methods, which catch only SqlException, this handler takes every
            ' exception type. That includes anything raised while constructing the object or
            ' inside its Save.
            Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                String.Format("The exception {0} occurred while attempting to create an Extra Feature.", ex.Message))

            ' A new Result replaces whatever Save may have produced before the exception, so no
            ' partial status survives.
            theResult = New Response.Result
            ' Failure here uses code 1. The database methods below pair code 3 with their
            ' SqlException failures and code 2 with each Success.
            theResult.SetResponse(Response.ResponseStatus.Failure, _
                1, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic")
            ' Only the stack trace goes into AdvancedErrors. The exception message reaches only
            ' the error log above.
            theResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create an Extra Feature: {0}.", ex.StackTrace)
        End Try

        ' The Result is always assigned by this point, either from Save or from the catch block.
        Return theResult

    End Function

#End Region

#Region "Query Methods"

    ''' <summary>
    ''' Gets Extra Features.
    ''' </summary>
    ''' <param name="PlanId">PlanId.</param>
    ''' <param name="PlanTemplateId">Plan Template Id.</param>
    ''' <param name="ExtraFeaturesRef">A collection of Extra Features returned by reference.</param>
    ''' <returns>A Result object.</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetExtraFeatures(ByVal PlanId As Integer, _
                                            ByVal PlanTemplateId As Integer, _
                                            ByRef ExtraFeaturesRef As ExtraFeatureCollection) As Response.Result

        ' Created up front with no response set. It is returned that way when the stored procedure
        ' gives a nonzero return code, because SetResponse runs only on a zero code or in the
        ' catch block.
        Dim theResult As New Response.Result
        Dim returnCode As Integer
        ' A new connection is made per call. It is opened inside the Try and closed in the Finally
        ' block only if its state is Open.
        Dim theConnection As New SqlClient.SqlConnection
        ' Starts as Nothing so the Finally block can tell whether the wrapper ever supplied a
        ' reader.
        Dim theDataReader As IDataReader = Nothing
        Dim currRecord As ExtraFeature = Nothing
        ' These per-row values are overwritten on every iteration before each ExtraFeature is
        ' built, so nothing carries over from one row to the next.
        Dim currExtraFeatureId As Integer
        Dim currPlanId As Integer
        Dim currPlanTemplateId As Integer
        Dim currName As String
        Dim currDescription As String
        Dim currIsAvailable As Boolean
        Dim currStartDate As Long
        Dim currEndDate As Long
        Dim currIsAvailableToAllRoles As Boolean
        Dim currAdditionTemplateId As Integer
        Dim currDeletionTemplateId As Integer
        Dim currCreationDate As DateTime
        Dim currLastModifiedDate As DateTime

        ' Logged before the connection string is fetched, so this line appears even if GetConnStr
        ' or Open fails.
        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeatures", _
            "Attempting to retrieve Extra Features from the database.")


        'Set the connection string.
        theConnection.ConnectionString = Data.HelmData.GetInstance.GetConnStr()

        'Make the call to the database.
        Try

            'Open the connection.
            theConnection.Open()

            'Execute the stored procedure.
            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeatures", _
                String.Format("Executing stored procedure ExtraFeaturesGet with parameters (@PlanId: {0}, @PlanTemplateId: {1}).", _
                              PlanId, PlanTemplateId))
            ' ExtraFeaturesGet fills theDataReader through its last argument. The reader draws on
            ' theConnection, which therefore has to stay open until the loop below has consumed
            ' every row.
            returnCode = Helm4DB.ExtraFeaturesGet(theConnection, PlanId, PlanTemplateId, theDataReader)
            ' Rows are read only on a zero return code. The caller must pass an existing
            ' collection: rows are appended with Add, and the collection is never created or
            ' cleared here. Earlier entries therefore remain, and a Nothing argument throws
            ' NullReferenceException on the first row; that exception is not caught by the
            ' SqlException handler.
            If returnCode = 0 Then

                'Get results.
                While theDataReader.Read = True

                    'Retrieve Values
                    currExtraFeatureId = CInt(theDataReader.Item("ExtraFeatureId"))
                    ' Each column is cast directly. A NULL would arrive as DBNull, and its
                    ' conversion throws InvalidCastException. That exception escapes the method
                    ' after Finally runs, leaving any rows already added in the collection.
                    currPlanId = CInt(theDataReader.Item("PlanId"))
                    currPlanTemplateId = CInt(theDataReader.Item("PlanTemplateId"))
                    ' Name and Description are both cast with CStr, so both columns are treated as
                    ' required text in the mapping.
                    currName = CStr(theDataReader.Item("Name"))
                    currDescription = CStr(theDataReader.Item("Description"))
                    currIsAvailable = CBool(theDataReader.Item("IsAvailable"))
                    ' StartDate and EndDate stay as raw Long values here. Unlike the creation and
                    ' modification dates, they are not wrapped in a DateTime before reaching the
                    ' constructor.
                    currStartDate = CLng(theDataReader.Item("StartDate"))
                    currEndDate = CLng(theDataReader.Item("EndDate"))
                    currIsAvailableToAllRoles = CBool(theDataReader.Item("IsAvailableToAllRoles"))
                    currAdditionTemplateId = CInt(theDataReader.Item("AdditionTemplateId"))
                    currDeletionTemplateId = CInt(theDataReader.Item("DeletionTemplateId"))
                    ' The column holds a tick count that is rebuilt as a UTC DateTime. For
                    ' example, 864000000000 ticks (10,000,000 per second times 86,400 seconds)
                    ' gives a value exactly one day after DateTime.MinValue. A negative or
                    ' oversized count makes the DateTime constructor throw
                    ' ArgumentOutOfRangeException, which is not caught here.
                    currCreationDate = New DateTime(CLng(theDataReader.Item("CreationDate")), DateTimeKind.Utc)
                    ' The same tick-to-UTC conversion is applied to the last-modified column.
                    currLastModifiedDate = New DateTime(CLng(theDataReader.Item("LastModifiedDate")), DateTimeKind.Utc)

                    'Create a new object instance.
                    currRecord = New ExtraFeature(currExtraFeatureId, _
                        currPlanId, currPlanTemplateId, _
                        currName, currDescription, _
                        currIsAvailable, currStartDate, currEndDate, currIsAvailableToAllRoles, _
                        currAdditionTemplateId, currDeletionTemplateId, _
                        currCreationDate, currLastModifiedDate)


                    'Add the object to the collection.
                    ExtraFeaturesRef.Add(currRecord)

                End While

                'Close the data reader.
                theDataReader.Close()

                ' Logged only after every row has been mapped and the reader closed.
                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeatures", _
                    "The stored procedure ExtraFeaturesGet executed successfully.")

                'Success.
                theResult.SetResponse(Response.ResponseStatus.Success, _
                    2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", _
                    "storedprocedurename=ExtraFeaturesGet")

            End If

        Catch ex As SqlClient.SqlException

            ' Reached for a SqlException from Open, from the stored procedure, or from reading
            ' rows. Rows appended before the error stay in the caller's collection.
            Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeatures", _
                "The stored procedure ExtraFeaturesGet failed with the following exceptions...")

            ' The Failure status stands alone, because Success is set only after the loop has
            ' finished.
            theResult.SetResponse(Response.ResponseStatus.Failure, _
                3, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic", _
                "storedprocedurename=ExtraFeaturesGet")

            ' A single SqlException can carry several SqlError entries. Each one is logged with
            ' its procedure, number and message, while the Result gets one combined status.
            For Each currErr As SqlClient.SqlError In ex.Errors
                Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeatures", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                  currErr.Procedure, currErr.Number, currErr.Message))
            Next

            ' Only the stack trace is placed in AdvancedErrors; the per-error SQL details reach
            ' only the log.
            theResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Extra Features: {0}", ex.StackTrace)
        Finally
            ' Disposed whenever the wrapper supplied a reader. This includes a reader already
            ' closed on the success path and one abandoned mid-loop by an exception.
            If theDataReader Is Nothing = False Then theDataReader.Dispose()
            ' Close and Dispose run only when the connection is Open. If Open itself failed, the
            ' state is not Open and neither call is made.
            If theConnection.State = ConnectionState.Open Then
                theConnection.Close()
                theConnection.Dispose()
            End If
        End Try

        ' The outcome is Success after full reading, Failure after a SqlException, or no status
        ' after a nonzero return code.
        Return theResult

    End Function

    ''' <summary>
    ''' Gets Extra Features.
    ''' </summary>
    ''' <param name="AccountRoleId">Account Role Id.</param>
    ''' <param name="ExtraFeaturesRef">A collection of Extra Features returned by reference.</param>
    ''' <returns>A Result object.</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetExtraFeaturesByAccountRoleId(ByVal AccountRoleId As Integer, _
                                                           ByRef ExtraFeaturesRef As ExtraFeatureCollection) As Response.Result

        ' Same pattern as GetExtraFeatures, differing only in the stored procedure and its single
        ' AccountRoleId filter. A nonzero return code likewise leaves this Result without a
        ' status.
        Dim theResult As New Response.Result
        Dim returnCode As Integer
        ' A fresh connection per call, released in the Finally block only when it reached the Open
        ' state.
        Dim theConnection As New SqlClient.SqlConnection
        Dim currRecord As ExtraFeature = Nothing
        Dim theDataReader As IDataReader = Nothing
        ' Row values use the same column names, order and casts as the other two ExtraFeature
        ' readers. A schema change has to be applied to all three mappings.
        Dim currExtraFeatureId As Integer
        Dim currPlanId As Integer
        Dim currPlanTemplateId As Integer
        Dim currName As String
        Dim currDescription As String
        Dim currIsAvailable As Boolean
        Dim currStartDate As Long
        Dim currEndDate As Long
        Dim currIsAvailableToAllRoles As Boolean
        Dim currAdditionTemplateId As Integer
        Dim currDeletionTemplateId As Integer
        Dim currCreationDate As DateTime
        Dim currLastModifiedDate As DateTime

        ' Logged before any database work, so it appears even when the connection cannot be
        ' opened.
        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeaturesByAccountRoleId", _
            "Attempting to retrieve ExtraFeatures from the database.")


        'Set the connection string.
        theConnection.ConnectionString = Data.HelmData.GetInstance.GetConnStr()

        'Make the call to the database.
        Try

            'Open the connection.
            theConnection.Open()

            'Execute the stored procedure.
            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeaturesByAccountRoleId", _
                String.Format("Executing stored procedure ExtraFeaturesGetByAccountRoleId with parameters (@AccountRoleId: {0}).", AccountRoleId))
            ' ExtraFeaturesGetByAccountRoleId returns its reader through the last argument. The
            ' connection must stay open while that reader is consumed.
            returnCode = Helm4DB.ExtraFeaturesGetByAccountRoleId(theConnection, AccountRoleId, theDataReader)
            ' Rows are appended to the caller-supplied collection only on a zero return code. The
            ' collection is neither created nor cleared here, so existing entries remain and a
            ' Nothing argument fails on the first Add.
            If returnCode = 0 Then

                'Get results.
                While theDataReader.Read = True

                    'Retrieve Values
                    currExtraFeatureId = CInt(theDataReader.Item("ExtraFeatureId"))
                    currPlanId = CInt(theDataReader.Item("PlanId"))
                    currPlanTemplateId = CInt(theDataReader.Item("PlanTemplateId"))
                    currName = CStr(theDataReader.Item("Name"))
                    currDescription = CStr(theDataReader.Item("Description"))
                    ' CBool takes the column's Boolean value. A DBNull here would throw
                    ' InvalidCastException, which the SqlException handler does not catch.
                    currIsAvailable = CBool(theDataReader.Item("IsAvailable"))
                    currStartDate = CLng(theDataReader.Item("StartDate"))
                    currEndDate = CLng(theDataReader.Item("EndDate"))
                    currIsAvailableToAllRoles = CBool(theDataReader.Item("IsAvailableToAllRoles"))
                    currAdditionTemplateId = CInt(theDataReader.Item("AdditionTemplateId"))
                    currDeletionTemplateId = CInt(theDataReader.Item("DeletionTemplateId"))
                    ' CreationDate and LastModifiedDate are tick counts rebuilt as UTC DateTime
                    ' values, while StartDate and EndDate above stay raw Long values.
                    currCreationDate = New DateTime(CLng(theDataReader.Item("CreationDate")), DateTimeKind.Utc)
                    currLastModifiedDate = New DateTime(CLng(theDataReader.Item("LastModifiedDate")), DateTimeKind.Utc)

                    'Create a new object instance.
                    currRecord = New ExtraFeature(currExtraFeatureId, _
                        currPlanId, currPlanTemplateId, _
                        currName, currDescription, _
                        currIsAvailable, currStartDate, currEndDate, currIsAvailableToAllRoles, _
                        currAdditionTemplateId, currDeletionTemplateId, _
                        currCreationDate, currLastModifiedDate)


                    'Add the object to the collection.
                    ExtraFeaturesRef.Add(currRecord)

                End While

                'Close the data reader.
                theDataReader.Close()

                ' Success is recorded only after the reader has been exhausted and closed.
                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeaturesByAccountRoleId", _
                    "The stored procedure ExtraFeaturesGetByAccountRoleId executed successfully.")

                'Success.
                theResult.SetResponse(Response.ResponseStatus.Success, _
                    2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", _
                    "storedprocedurename=ExtraFeaturesGetByAccountRoleId")

            End If

        Catch ex As SqlClient.SqlException

            ' Any SqlException from opening, executing or reading ends here. Rows already added
            ' remain in the caller's collection.
            Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeaturesByAccountRoleId", _
                "The stored procedure ExtraFeaturesGetByAccountRoleId failed with the following exceptions...")

            ' Code 3 with Failure, matching the other SqlException handlers in this class.
            theResult.SetResponse(Response.ResponseStatus.Failure, _
                3, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic", _
                "storedprocedurename=ExtraFeaturesGetByAccountRoleId")

            ' Every SqlError inside the exception is logged separately, so several server-side
            ' errors from one call all appear in the log.
            For Each currErr As SqlClient.SqlError In ex.Errors
                Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeaturesByAccountRoleId", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                  currErr.Procedure, currErr.Number, currErr.Message))
            Next

            ' AdvancedErrors also records the AccountRoleId, which identifies the filter that
            ' failed next to the stack trace.
            theResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Extra Features for Account Role Id {0}: {1}", AccountRoleId, ex.StackTrace)
        Finally
            ' The reader is disposed whether or not it was closed, including after a partial read.
            If theDataReader Is Nothing = False Then theDataReader.Dispose()
            ' Only an opened connection is closed and disposed; a failed Open skips both calls.
            If theConnection.State = ConnectionState.Open Then
                theConnection.Close()
                theConnection.Dispose()
            End If
        End Try

        Return theResult

    End Function

    ''' <summary>
    ''' Gets an Extra Feature.
    ''' </summary>
    ''' <param name="ExtraFeatureId">The Extra Feature identity.</param>
    ''' <param name="ExtraFeatureRef">An Extra Feature returned by reference.</param>
    ''' <returns>A Result object.</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetExtraFeature(ByVal ExtraFeatureId As Integer, ByRef ExtraFeatureRef As ExtraFeature) As Response.Result

        ' Success is reported whenever the procedure returns zero, whether or not a row was found.
        ' A nonzero code leaves the Result without a status.
        Dim theResult As New Response.Result
        Dim returnCode As Integer
        Dim theConnection As New SqlClient.SqlConnection
        ' Starts as Nothing so that Finally disposes a reader only if the wrapper produced one.
        Dim theDataReader As IDataReader = Nothing
        ' Scratch values for the single row; same columns and casts as the collection readers
        ' above.
        Dim currExtraFeatureId As Integer
        Dim currPlanId As Integer
        Dim currPlanTemplateId As Integer
        Dim currName As String
        Dim currDescription As String
        Dim currIsAvailable As Boolean
        Dim currStartDate As Long
        Dim currEndDate As Long
        Dim currIsAvailableToAllRoles As Boolean
        Dim currAdditionTemplateId As Integer
        Dim currDeletionTemplateId As Integer
        Dim currCreationDate As DateTime
        Dim currLastModifiedDate As DateTime

        ' Logged before the connection string is read, so it appears even when Open fails.
        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeature", _
            "Attempting to retrieve an Extra Feature from the database.")


        'Set the connection string.
        theConnection.ConnectionString = Data.HelmData.GetInstance.GetConnStr()

        'Make the call to the database.
        Try

            'Open the connection.
            theConnection.Open()

            'Execute the stored procedure.
            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeature", _
                String.Format("Executing stored procedure ExtraFeatureGet with parameters (@ExtraFeatureId: {0}).", _
                              ExtraFeatureId))
            ' ExtraFeatureGet returns a reader for the requested identity through its last
            ' argument. Only the first row of that reader is ever used.
            returnCode = Helm4DB.ExtraFeatureGet(theConnection, ExtraFeatureId, theDataReader)
            ' Only the first row is read. If there is none, ExtraFeatureRef keeps whatever the
            ' caller passed in, possibly Nothing, yet the Result still reports Success. Callers
            ' must therefore check the reference, not the status, to detect a missing record.
            If returnCode = 0 Then

                'Retrieve the result.
                If theDataReader.Read = True Then

                    'Retrieve Values
                    currExtraFeatureId = CInt(theDataReader.Item("ExtraFeatureId"))
                    ' A DBNull in any column throws InvalidCastException, which escapes this
                    ' method after Finally runs and leaves ExtraFeatureRef unchanged.
                    currPlanId = CInt(theDataReader.Item("PlanId"))
                    currPlanTemplateId = CInt(theDataReader.Item("PlanTemplateId"))
                    currName = CStr(theDataReader.Item("Name"))
                    currDescription = CStr(theDataReader.Item("Description"))
                    currIsAvailable = CBool(theDataReader.Item("IsAvailable"))
                    currStartDate = CLng(theDataReader.Item("StartDate"))
                    currEndDate = CLng(theDataReader.Item("EndDate"))
                    currIsAvailableToAllRoles = CBool(theDataReader.Item("IsAvailableToAllRoles"))
                    currAdditionTemplateId = CInt(theDataReader.Item("AdditionTemplateId"))
                    currDeletionTemplateId = CInt(theDataReader.Item("DeletionTemplateId"))
                    ' Tick counts become UTC DateTime values. For example, 864000000000 ticks is
                    ' one day past DateTime.MinValue.
                    currCreationDate = New DateTime(CLng(theDataReader.Item("CreationDate")), DateTimeKind.Utc)
                    currLastModifiedDate = New DateTime(CLng(theDataReader.Item("LastModifiedDate")), DateTimeKind.Utc)

                    'Create a new object instance.
                    ExtraFeatureRef = New ExtraFeature(currExtraFeatureId, _
                            currPlanId, currPlanTemplateId, _
                            currName, currDescription, _
                            currIsAvailable, currStartDate, currEndDate, currIsAvailableToAllRoles, _
                            currAdditionTemplateId, currDeletionTemplateId, _
                            currCreationDate, currLastModifiedDate)

                    'Close the data reader.
                    theDataReader.Close()

                Else
                    'A record was not found, the object is new.
                End If

                ' This message and the Success status below are produced for both the found and
                ' the not-found cases.
                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeature", _
                    "The stored procedure ExtraFeatureGet executed successfully.")

                'Success.
                theResult.SetResponse(Response.ResponseStatus.Success, _
                    2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", _
                    "storedprocedurename=ExtraFeatureGet")

            End If

        Catch ex As SqlClient.SqlException

            ' Reached for a SqlException from Open, from ExtraFeatureGet, or from reading its row.
            Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeature", _
                "The stored procedure ExtraFeatureGet failed with the following exceptions...")

            ' Code 3 with Failure; ExtraFeatureRef is left as the caller passed it unless the row
            ' had already been mapped.
            theResult.SetResponse(Response.ResponseStatus.Failure, _
                3, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic", _
                "storedprocedurename=ExtraFeatureGet")

            ' Each SqlError in the exception is logged on its own line.
            For Each currErr As SqlClient.SqlError In ex.Errors
                Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeature", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                  currErr.Procedure, currErr.Number, currErr.Message))
            Next

            ' Only the stack trace goes into AdvancedErrors.
            theResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve an Extra Feature: {0}", ex.StackTrace)
        Finally
            ' Disposes the reader in every case. On the not-found path this is the only release it
            ' gets, since Close runs only when a row was read.
            If theDataReader Is Nothing = False Then theDataReader.Dispose()
            ' Close and Dispose run only for a connection that reached the Open state.
            If theConnection.State = ConnectionState.Open Then
                theConnection.Close()
                theConnection.Dispose()
            End If
        End Try

        ' Outcomes: Success (with or without a record), Failure after a SqlException, or no status
        ' after a nonzero code.
        Return theResult

    End Function

    ''' <summary>
    ''' Adds an Account Role to an Extra Feature.
    ''' </summary>
    ''' <param name="ExtraFeatureId">Extra Feature Id.</param>
    ''' <param name="AccountRoleId">Account Role Id.</param>
    ''' <returns>A Result object.</returns>
    ''' <remarks></remarks>
    Friend Shared Function AddAccountRole(ByVal ExtraFeatureId As Integer, _
                                        ByVal AccountRoleId As Integer) As Response.Result

        ' Stays without a status if the stored procedure returns a nonzero code.
        Dim theResult As New Response.Result
        Dim returnCode As Integer
        Dim theConnection As New SqlClient.SqlConnection
        ' Passed to the wrapper as its last argument. Its value is never read afterwards or placed
        ' in the Result, so callers learn only the status.
        Dim currExtraFeatureAccountRoleId As Integer

        ' Logged before any database work.
        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddAccountRole", _
            "Attempting to add a Extra Feature Account Role to the database.")


        'Set the connection string.
        theConnection.ConnectionString = Data.HelmData.GetInstance.GetConnStr()

        'Make the call to the database.
        Try

            'Open the connection.
            theConnection.Open()

            'Execute the stored procedure.
            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddAccountRole", _
                String.Format("Executing stored procedure ExtraFeatureAccountRoleAdd with parameters (@ExtraFeatureId: {0}, @AccountRoleId: {1}).", _
                              ExtraFeatureId, AccountRoleId))
            ' The link's timestamp is taken at call time as DateTime.UtcNow.Ticks, so it records
            ' when this method ran rather than any time held by the caller.
            returnCode = Helm4DB.ExtraFeatureAccountRoleAdd(theConnection, _
                                                            ExtraFeatureId, _
                                                            AccountRoleId, _
                                                            DateTime.UtcNow.Ticks, _
                                                            currExtraFeatureAccountRoleId)
            ' Success requires a zero return code. No data reader is involved here, so only the
            ' connection needs releasing in Finally.
            If returnCode = 0 Then

                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddAccountRole", _
                    "The stored procedure ExtraFeatureAccountRoleAdd executed successfully.")

                'Success.
                theResult.SetResponse(Response.ResponseStatus.Success, _
                    2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", _
                    "storedprocedurename=ExtraFeatureAccountRoleAdd")

            End If

        Catch ex As SqlClient.SqlException

            ' Reached when opening the connection or executing ExtraFeatureAccountRoleAdd raises a
            ' SqlException.
            Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "AddAccountRole", _
                "The stored procedure ExtraFeatureAccountRoleAdd failed with the following exceptions...")

            ' Code 3 with Failure, the same pairing used by every SqlException handler in this
            ' class.
            theResult.SetResponse(Response.ResponseStatus.Failure, _
                3, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic", _
                "storedprocedurename=ExtraFeatureAccountRoleAdd")

            ' Several SqlError entries can arrive in one exception, and each is logged.
            For Each currErr As SqlClient.SqlError In ex.Errors
                Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "AddAccountRole", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                  currErr.Procedure, currErr.Number, currErr.Message))
            Next

            ' Both identities are written into AdvancedErrors so the failed pair can be traced
            ' from the Result alone.
            theResult.AdvancedErrors = String.Format("An exception occurred while attempting to add Extra Feature Account Role (Extra Feature Id {0}, Account Role Id {1}): {2}", _
                                                     ExtraFeatureId, AccountRoleId, ex.StackTrace)
        Finally
            ' Close and Dispose only run for a connection that reached the Open state.
            If theConnection.State = ConnectionState.Open Then
                theConnection.Close()
                theConnection.Dispose()
            End If
        End Try

        ' The outcome is Success, Failure, or no status after a nonzero code.
        Return theResult

    End Function

    ''' <summary>
    ''' Removes an Account Role from an Extra Feature.
    ''' </summary>
    ''' <param name="ExtraFeatureId">Extra Feature Id.</param>
    ''' <param name="AccountRoleId">Account Role Id.</param>
    ''' <returns>A Result object.</returns>
    ''' <remarks></remarks>
    Friend Shared Function RemoveAccountRole(ByVal ExtraFeatureId As Integer, _
                                             ByVal AccountRoleId As Integer) As Response.Result

        ' Returned without a status when the procedure gives a nonzero code.
        Dim theResult As New Response.Result
        Dim returnCode As Integer
        Dim theConnection As New SqlClient.SqlConnection
        ' Handed to the delete wrapper as its last argument and not read again afterwards.
        Dim currExtraFeatureAccountRoleId As Integer

        ' Logged before the connection string is obtained.
        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RemoveAccountRole", _
            "Attempting to remove an Extra Feature Account Role from the database.")


        'Set the connection string.
        theConnection.ConnectionString = Data.HelmData.GetInstance.GetConnStr()

        'Make the call to the database.
        Try

            'Open the connection.
            theConnection.Open()

            'Execute the stored procedure.
            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RemoveAccountRole", _
                String.Format("Executing stored procedure ExtraFeatureAccountRoleDelete with parameters (@ExtraFeatureId: {0}, @AccountRoleId: {1}).", _
                              ExtraFeatureId, AccountRoleId))
            ' Unlike the add, no timestamp is passed. The pair of identities alone selects the
            ' link to remove.
            returnCode = Helm4DB.ExtraFeatureAccountRoleDelete(theConnection, _
                                                               ExtraFeatureId, _
                                                               AccountRoleId, _
                                                               currExtraFeatureAccountRoleId)
            ' Success depends on the return code alone. Nothing here checks whether a matching
            ' link existed.
            If returnCode = 0 Then

                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RemoveAccountRole", _
                    "The stored procedure ExtraFeatureAccountRoleDelete executed successfully.")

                'Success.
                theResult.SetResponse(Response.ResponseStatus.Success, _
                    2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", _
                    "storedprocedurename=ExtraFeatureAccountRoleDelete")

            End If

        Catch ex As SqlClient.SqlException

            ' Reached for a SqlException from Open or from ExtraFeatureAccountRoleDelete.
            Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "RemoveAccountRole", _
                "The stored procedure ExtraFeatureAccountRoleDelete failed with the following exceptions...")

            ' Code 3 with Failure, consistent with the other handlers.
            theResult.SetResponse(Response.ResponseStatus.Failure, _
                3, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic", _
                "storedprocedurename=ExtraFeatureAccountRoleDelete")

            ' Each SqlError is logged with its procedure, number and message.
            For Each currErr As SqlClient.SqlError In ex.Errors
                Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "RemoveAccountRole", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                  currErr.Procedure, currErr.Number, currErr.Message))
            Next

            ' Both identities appear in AdvancedErrors along with the stack trace.
            theResult.AdvancedErrors = String.Format("An exception occurred while attempting to delete an Extra Feature Account Role (Extra Feature Id {0}, Account Role Id {1}): {2}", _
                                                     ExtraFeatureId, AccountRoleId, ex.StackTrace)
        Finally
            ' An unopened connection is neither closed nor disposed here.
            If theConnection.State = ConnectionState.Open Then
                theConnection.Close()
                theConnection.Dispose()
            End If
        End Try

        ' The outcome is Success, Failure, or no status after a nonzero code.
        Return theResult

    End Function

    ''' <summary>
    ''' Gets Account Roles.
    ''' </summary>
    ''' <param name="ExtraFeatureId">Extra Feature Id.</param>
    ''' <param name="AccountRolesRef">A collection of Account Roles.</param>
    ''' <returns>A Result object.</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetAccountRoles(ByVal ExtraFeatureId As Integer, _
                                           ByRef AccountRolesRef As AccountRoleCollection) As Response.Result

        ' Left without a status when ExtraFeatureAccountRolesGet returns a nonzero code.
        Dim theResult As New Response.Result
        Dim returnCode As Integer
        ' Assigned a new AccountRole on every iteration before it is added, so no two collection
        ' entries share an instance.
        Dim theAccountRole As AccountRole = Nothing
        Dim theConnection As New SqlClient.SqlConnection
        ' Starts as Nothing so that Finally can skip disposal when no reader was produced.
        Dim theDataReader As IDataReader = Nothing
        ' These per-row values map the account-role columns and are overwritten for each record.
        Dim currAccountRoleId As Integer
        Dim currAccountId As Integer
        Dim currName As String
        Dim currDescription As String
        Dim currIsPublic As Boolean
        Dim currTemplateName As String
        Dim currCreationDate As DateTime
        Dim currLastModifiedDate As DateTime

        ' Logged before the connection is opened.
        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountRoles", _
            "Attempting to retrieve Account Roles from the database.")


        'Set the connection string.
        theConnection.ConnectionString = Data.HelmData.GetInstance.GetConnStr()

        'Make the call to the database.
        Try

            'Open the connection.
            theConnection.Open()

            'Execute the stored procedure.
            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountRoles", _
                String.Format("Executing stored procedure ExtraFeatureAccountRolesGet with parameters (@ExtraFeatureId: {0}).", _
                              ExtraFeatureId))
            ' ExtraFeatureAccountRolesGet returns its reader through the last argument, and the
            ' connection must stay open while the reader is read.
            returnCode = Helm4DB.ExtraFeatureAccountRolesGet(theConnection, ExtraFeatureId, theDataReader)
            ' Rows are appended only on a zero return code. AccountRolesRef must already exist; it
            ' is neither created nor cleared, so prior entries remain and a Nothing argument fails
            ' on the first Add.
            If returnCode = 0 Then

                'Get results.
                While theDataReader.Read = True

                    'Retrieve Values
                    currAccountRoleId = CInt(theDataReader.Item("AccountRoleId"))
                    ' Eight columns feed the AccountRole constructor. Any DBNull among them throws
                    ' InvalidCastException, which is not caught here.
                    currAccountId = CInt(theDataReader.Item("AccountId"))
                    currName = CStr(theDataReader.Item("Name"))
                    currDescription = CStr(theDataReader.Item("Description"))
                    currIsPublic = CBool(theDataReader.Item("IsPublic"))
                    ' TemplateName is read as a string, whereas ExtraFeature rows carry numeric
                    ' template identities. It is cast with CStr, so the column is expected to be
                    ' non-NULL.
                    currTemplateName = CStr(theDataReader.Item("TemplateName"))
                    ' The tick count is rebuilt as a UTC DateTime, in the same way as in the
                    ' ExtraFeature readers.
                    currCreationDate = New DateTime(CLng(theDataReader.Item("CreationDate")), DateTimeKind.Utc)
                    currLastModifiedDate = New DateTime(CLng(theDataReader.Item("LastModifiedDate")), DateTimeKind.Utc)


                    'Create a new object instance.
                    theAccountRole = New AccountRole(currAccountRoleId, currAccountId, _
                                                     currName, currDescription, _
                                                     currIsPublic, currTemplateName, _
                                                     currCreationDate, currLastModifiedDate)

                    'Add the object to the collection.
                    AccountRolesRef.Add(theAccountRole)

                End While

                'Close the data reader.
                theDataReader.Close()

                ' Logged after all rows have been mapped and the reader closed.
                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountRoles", _
                    "The stored procedure ExtraFeatureAccountRolesGet executed successfully.")

                'Success.
                theResult.SetResponse(Response.ResponseStatus.Success, _
                    2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", _
                    "storedprocedurename=ExtraFeatureAccountRolesGet")

            End If

        Catch ex As SqlClient.SqlException

            ' Reached for a SqlException from opening, executing or reading. Roles already added
            ' stay in the collection.
            Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountRoles", _
                "The stored procedure ExtraFeatureAccountRolesGet failed with the following exceptions...")

            ' Code 3 with Failure.
            theResult.SetResponse(Response.ResponseStatus.Failure, _
                3, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic", _
                "storedprocedurename=ExtraFeatureAccountRolesGet")

            ' Each SqlError inside the exception gets its own log line.
            For Each currErr As SqlClient.SqlError In ex.Errors
                Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountRoles", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                  currErr.Procedure, currErr.Number, currErr.Message))
            Next

            ' The ExtraFeatureId is written into AdvancedErrors with the stack trace.
            theResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Account Roles for Extra Feature Id {0}: {1}", ExtraFeatureId, ex.StackTrace)
        Finally
            ' Disposes any reader the wrapper produced, including one abandoned mid-loop by an
            ' exception.
            If theDataReader Is Nothing = False Then theDataReader.Dispose()

            ' Close and Dispose only for a connection that actually opened.
            If theConnection.State = ConnectionState.Open Then
                theConnection.Close()
                theConnection.Dispose()
            End If
        End Try

        ' The outcome is Success after full reading, Failure, or no status.
        Return theResult

    End Function

#End Region

#Region "Save & Delete Methods"

    ''' <summary>
    ''' Saves the contents of an Extra Feature to the database.
    ''' </summary>
    ''' <param name="ExtraFeatureRef">An Extra Feature.</param>
    ''' <returns>A Result object.</returns>
    ''' <remarks></remarks>
    Friend Shared Function Save(ByRef ExtraFeatureRef As ExtraFeature) As Response.Result

        ' Returned without a status when the object is neither new nor dirty, or when the chosen
        ' procedure returns a nonzero code.
        Dim theResult As New Response.Result
        Dim returnCode As Integer
        Dim theConnection As New SqlClient.SqlConnection
        ' Used only to compose the parameter list for the debug log. The stored procedures receive
        ' the values directly, not this text.
        Dim theStringBuilder As New Text.StringBuilder
        ' Output of ExtraFeatureAdd. It reaches the caller through SetInteger and is not written
        ' into the object.
        Dim newExtraFeatureId As Integer
        ' Filled by the add and update wrappers but never inspected, so success depends only on
        ' returnCode.
        Dim rowsAffected As Integer

        ' Logged on every call, including when neither branch below touches the database.
        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
            "Attempting to save Extra Feature data to the database.")

        ' IsNew selects an insert. Otherwise an update runs only when IsDirty is set, and an
        ' object that is neither gets no database call.
        If ExtraFeatureRef.IsNew Then

            'Set the connection string.
            theConnection.ConnectionString = Data.HelmData.GetInstance.GetConnStr()

            'Make the call to the database.
            Try

                'Build the output string.
                theStringBuilder.AppendFormat("(@PlanId: {0}, @PlanTemplateId: {1}, ", ExtraFeatureRef.PlanId, ExtraFeatureRef.PlanTemplateId)
                ' Name and Description are formatted as given, so the log line carries their full
                ' text.
                theStringBuilder.AppendFormat("@Name: {0}, @Description: {1}, ", ExtraFeatureRef.Name, ExtraFeatureRef.Description)
                ' StartDate is sent as StartDateUTC.Ticks and EndDate as EndDateTicks, the same
                ' forms passed to ExtraFeatureAdd.
                theStringBuilder.AppendFormat("@IsAvailable: {0}, @StartDate: {1}, ", ExtraFeatureRef.IsAvailable, ExtraFeatureRef.StartDateUTC.Ticks)
                theStringBuilder.AppendFormat("@EndDate: {0}, @IsAvailableToAllRoles: {1}, ", ExtraFeatureRef.EndDateTicks, ExtraFeatureRef.IsAvailableToAllRoles)
                theStringBuilder.AppendFormat("@AdditionTemplateId: {0}, @DeletionTemplateId: {1}, ", ExtraFeatureRef.AdditionTemplateId, ExtraFeatureRef.DeletionTemplateId)
                ' Only the creation timestamp goes with an insert; ExtraFeatureAdd takes no
                ' last-modified value.
                theStringBuilder.AppendFormat("@CreationDate: {0})", ExtraFeatureRef.CreationDateUTC.Ticks)

                'Open the connection.
                theConnection.Open()

                'Execute the stored procedure.
                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                        String.Format("Executing stored procedure ExtraFeatureAdd with parameters {0}.", _
                                      theStringBuilder.ToString()))
                ' Eleven values from the object go to ExtraFeatureAdd after the connection,
                ' followed by the two outputs newExtraFeatureId and rowsAffected.
                returnCode = Helm4DB.ExtraFeatureAdd(theConnection, ExtraFeatureRef.PlanId, ExtraFeatureRef.PlanTemplateId, ExtraFeatureRef.Name, ExtraFeatureRef.Description, ExtraFeatureRef.IsAvailable, ExtraFeatureRef.StartDateUTC.Ticks, ExtraFeatureRef.EndDateTicks, ExtraFeatureRef.IsAvailableToAllRoles, ExtraFeatureRef.AdditionTemplateId, ExtraFeatureRef.DeletionTemplateId, ExtraFeatureRef.CreationDateUTC.Ticks, newExtraFeatureId, rowsAffected)
                ' On a nonzero code the flags are left unchanged, so a later Save attempts the
                ' insert again.
                If returnCode = 0 Then

                    Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                        "The stored procedure ExtraFeatureAdd executed successfully.")

                    'Success.
                    theResult.SetResponse(Response.ResponseStatus.Success, _
                        2, _
                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                        "Generic", _
                        "storedprocedurename=ExtraFeatureAdd")

                    ' The new identity travels in the Result. The object's ExtraFeatureId is not
                    ' changed here, so callers that need it must take it from the Result.
                    theResult.SetInteger(newExtraFeatureId)

                    'The object is not longer new - it is persisted.
                    ExtraFeatureRef.IsNew = False
                    ' With both flags cleared, a repeated Save without further changes makes no
                    ' database call until IsDirty is set again.
                    ExtraFeatureRef.IsDirty = False

                End If

            Catch ex As SqlClient.SqlException

                ' Reached for a SqlException from Open or from ExtraFeatureAdd; the flags stay as
                ' they were.
                Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                    "The stored procedure ExtraFeatureAdd failed with the following exceptions...")

                ' Code 3 with Failure; no identity is set on the Result.
                theResult.SetResponse(Response.ResponseStatus.Failure, _
                    3, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", _
                    "storedprocedurename=ExtraFeatureAdd")

                ' Each SqlError is logged separately.
                For Each currErr As SqlClient.SqlError In ex.Errors
                    Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                        String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                      currErr.Procedure, currErr.Number, currErr.Message))
                Next

                ' Only the stack trace is stored in AdvancedErrors.
                theResult.AdvancedErrors = String.Format("An exception occurred while attempting to add an Extra Feature: {0}", ex.StackTrace)
            Finally
                ' Releases the connection only if it opened.
                If theConnection.State = ConnectionState.Open Then
                    theConnection.Close()
                    theConnection.Dispose()
                End If
            End Try

        Else

            'Determine if the object is dirty.
            If ExtraFeatureRef.IsDirty Then

                'Set the connection string.
                theConnection.ConnectionString = Data.HelmData.GetInstance.GetConnStr()

                'Make the call to the database.
                Try

                    'Build the output string.
                    theStringBuilder.AppendFormat("(@ExtraFeatureId: {0}, @PlanId: {1}, ", _
                        ExtraFeatureRef.ExtraFeatureId, ExtraFeatureRef.PlanId)
                    ' These segments only feed the debug log line and have no effect on the update
                    ' call.
                    theStringBuilder.AppendFormat("@PlanTemplateId: {0}, @Name: {1}, ", _
                        ExtraFeatureRef.PlanTemplateId, ExtraFeatureRef.Name)
                    theStringBuilder.AppendFormat("@Description: {0}, @IsAvailable: {1})", _
                        ExtraFeatureRef.Description, ExtraFeatureRef.IsAvailable)
                    theStringBuilder.AppendFormat("@StartDate: {0}, @EndDate: {1})", _
                        ExtraFeatureRef.StartDateUTC.Ticks, ExtraFeatureRef.EndDateTicks)
                    theStringBuilder.AppendFormat("@IsAvailableToAllRoles: {0}, @AdditionTemplateId: {1})", _
                        ExtraFeatureRef.IsAvailableToAllRoles, ExtraFeatureRef.AdditionTemplateId)
                    theStringBuilder.AppendFormat("@DeletionTemplateId: {0}, @LastModifiedDate: {1})", _
                        ExtraFeatureRef.DeletionTemplateId, ExtraFeatureRef.LastModifiedDateUTC.Ticks)

                    'Open the connection.
                    theConnection.Open()

                    'Execute the stored procedure.
                    Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                            String.Format("Executing stored procedure ExtraFeatureUpdate with parameters {0}.", _
                                          theStringBuilder.ToString()))
                    ' The update sends the identity first, then the same fields as the insert,
                    ' with LastModifiedDateUTC.Ticks in place of the creation timestamp.
                    ' rowsAffected is again received but not checked.
                    returnCode = Helm4DB.ExtraFeatureUpdate(theConnection, ExtraFeatureRef.ExtraFeatureId, ExtraFeatureRef.PlanId, ExtraFeatureRef.PlanTemplateId, ExtraFeatureRef.Name, ExtraFeatureRef.Description, ExtraFeatureRef.IsAvailable, ExtraFeatureRef.StartDateUTC.Ticks, ExtraFeatureRef.EndDateTicks, ExtraFeatureRef.IsAvailableToAllRoles, ExtraFeatureRef.AdditionTemplateId, ExtraFeatureRef.DeletionTemplateId, ExtraFeatureRef.LastModifiedDateUTC.Ticks, rowsAffected)
                    ' A nonzero code leaves IsDirty set, so the next Save tries the update again.
                    If returnCode = 0 Then

                        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                            "The stored procedure ExtraFeatureUpdate executed successfully.")

                        'Success.
                        theResult.SetResponse(Response.ResponseStatus.Success, _
                            2, _
                            "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                            "Generic", _
                            "storedprocedurename=ExtraFeatureUpdate")

                        ' The Result carries the existing identity, so callers find an integer in
                        ' the Result after both a successful insert and a successful update.
                        theResult.SetInteger(ExtraFeatureRef.ExtraFeatureId)

                        ' Flags are cleared only when the runtime type is exactly ExtraFeature. An
                        ' instance of a derived type stays dirty after a successful update and is
                        ' updated again on the next Save.
                        If ExtraFeatureRef.GetType Is GetType(ExtraFeature) Then

                            'The object is not longer dirty - it is persisted.
                            ExtraFeatureRef.IsNew = False
                            ExtraFeatureRef.IsDirty = False
                        End If

                    End If

                Catch ex As SqlClient.SqlException

                    ' Reached for a SqlException from Open or ExtraFeatureUpdate; IsDirty stays
                    ' set.
                    Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                        "The stored procedure ExtraFeatureUpdate failed with the following exceptions...")

                    ' Code 3 with Failure; no identity is placed in the Result.
                    theResult.SetResponse(Response.ResponseStatus.Failure, _
                        3, _
                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                        "Generic", _
                        "storedprocedurename=ExtraFeatureUpdate")

                    ' Every SqlError in the exception is logged.
                    For Each currErr As SqlClient.SqlError In ex.Errors
                        Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                            String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                          currErr.Procedure, currErr.Number, currErr.Message))
                    Next

                    ' Only the stack trace is stored in AdvancedErrors.
                    theResult.AdvancedErrors = String.Format("An exception occurred while attempting to update an Extra Feature: {0}", ex.StackTrace)
                Finally
                    ' Releases the connection only if it reached the Open state.
                    If theConnection.State = ConnectionState.Open Then
                        theConnection.Close()
                        theConnection.Dispose()
                    End If
                End Try

            End If

        End If

        ' A Result with no status means either nothing needed saving or the procedure returned a
        ' nonzero code.
        Return theResult

    End Function

    ''' <summary>
    ''' Deletes an Extra Feature.
    ''' </summary>
    ''' <param name="ExtraFeatureRef">An Extra Feature.</param>
    ''' <returns>A Result object.</returns>
    ''' <remarks></remarks>
    Friend Shared Function Delete(ByRef ExtraFeatureRef As ExtraFeature) As Response.Result

        ' Left without a status when ExtraFeatureDelete returns a nonzero code.
        Dim theResult As New Response.Result
        Dim returnCode As Integer
        Dim theConnection As New SqlClient.SqlConnection
        ' Output of the delete wrapper, never examined afterwards.
        Dim rowsAffected As Integer

        ' Logged before any database work.
        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
            "Attempting to delete an Extra Feature from the database.")

        'Set the connection string.
        theConnection.ConnectionString = Data.HelmData.GetInstance.GetConnStr()

        'Make the call to the database.
        Try

            'Open the connection.
            theConnection.Open()

            'Execute the stored procedure.
            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                    String.Format("Executing stored procedure ExtraFeatureDelete with parameters (@ExtraFeatureId: {0}).", _
                                  ExtraFeatureRef.ExtraFeatureId))
            ' Only the identity is sent. The object's IsNew and IsDirty flags are neither
            ' consulted nor changed, and rowsAffected is not checked, so the outcome rests on
            ' returnCode alone.
            returnCode = Helm4DB.ExtraFeatureDelete(theConnection, ExtraFeatureRef.ExtraFeatureId, rowsAffected)
            ' Success and the echoed identity are set only on a zero code.
            If returnCode = 0 Then

                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                    "The stored procedure ExtraFeatureDelete executed successfully.")

                'Success.
                theResult.SetResponse(Response.ResponseStatus.Success, _
                    2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", _
                    "storedprocedurename=ExtraFeatureDelete")

                ' The deleted identity is echoed in the Result, as Save does with identities.
                theResult.SetInteger(ExtraFeatureRef.ExtraFeatureId)

            End If

        Catch ex As SqlClient.SqlException

            ' Reached for a SqlException from Open or ExtraFeatureDelete.
            Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                "The stored procedure ExtraFeatureDelete failed with the following exceptions...")

            ' Code 3 with Failure; no identity is set on the Result.
            theResult.SetResponse(Response.ResponseStatus.Failure, _
                3, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic", _
                "storedprocedurename=ExtraFeatureDelete")

            ' Each SqlError is logged with its procedure, number and message.
            For Each currErr As SqlClient.SqlError In ex.Errors
                Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                  currErr.Procedure, currErr.Number, currErr.Message))
            Next

            ' Only the stack trace goes into AdvancedErrors.
            theResult.AdvancedErrors = String.Format("An exception occurred while attempting to delete an Extra Feature: {0}", ex.StackTrace)
        Finally
            ' An unopened connection is neither closed nor disposed.
            If theConnection.State = ConnectionState.Open Then
                theConnection.Close()
                theConnection.Dispose()
            End If
        End Try

        ' The outcome is Success with the identity, Failure, or no status after a nonzero code.
        Return theResult

    End Function

#End Region

#End Region

End Class
