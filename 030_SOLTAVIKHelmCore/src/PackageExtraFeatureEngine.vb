' Reads, inserts, updates and deletes package extra feature rows through stored procedures reached
' via Helm4DB, turning each outcome into a SOLTAVIK.Helm.Response.Result instead of letting SQL
' errors escape. Callers obtain the single shared engine from GetInstance and pass business
' objects by reference; the read methods fill those references from data readers, and Save chooses
' between an insert and an update from the object's IsNew and IsDirty flags. Create builds a new
' object from an ExtraFeature template, links it to its Package and then calls the object's own
' Save. Every database method opens its own connection from HelmData's connection string and
' closes it in a Finally block, so no connection is kept between calls.
Imports SOLTAVIK.Base.Common.Utility
Imports System.Data.SqlClient
Imports System.Text

''' <summary>Manages all database operations involving the PackageExtraFeature object.</summary>
''' <remarks>
''' <note type="ReleaseNote">
''' <para type="Release">4.2.0</para>
''' <list type="bullet">
'''   <item>Extra Features Release.</item>
''' </list>
''' </note>
''' </remarks>
Friend NotInheritable Class PackageExtraFeatureEngine

#Region "Constants and Private declarations"

    ''' <summary>
    ''' Passed to every log call so that entries written by this class can be told apart by class
    ''' name.
    ''' </summary>
    Private Const ClassName As String = "PackageExtraFeatureEngine"

    ''' <summary>
    ''' Holds the one shared instance handed out by GetInstance; it is created on first use and then
    ''' kept for the life of the application domain.
    ''' </summary>
    Private Shared _engine As PackageExtraFeatureEngine

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Private so that instances can only be obtained through GetInstance; the engine holds no
    ''' per-call state, so one shared instance is enough.
    ''' </summary>
    Private Sub New()
        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Factory method used to get an instance of this object.
    ''' </summary>
    ''' <returns>An instance of this object.</returns>
    Friend Shared Function GetInstance() As PackageExtraFeatureEngine
        ' Lazy creation: the first call constructs the engine and writes the constructor's debug
        ' entry, and every later call returns that same object.
        If _engine Is Nothing Then
            _engine = New PackageExtraFeatureEngine
        End If

        Return _engine
    End Function

    ''' <summary>Creates a new instance of a class in a valid state.</summary>
    ''' <param name="PackageRef">A reference to a valid Package object.</param>
    ''' <param name="Quantity">The quantity included in the new Package Extra Feature.</param>
    ''' <param name="ExtraFeatureRef">Used to obtain the default values to initialize the new object instance.</param>
    ''' <param name="PackageExtraFeatureRef">A reference to the Package Extra Feature object instance.</param>
    ''' <returns>A SOLTAVIK.Helm.Response.Result object containing the Package Extra Feature identifier.</returns>
    Friend Function Create(ByRef PackageRef As Package, _
                           ByVal Quantity As Integer, _
                           ByRef ExtraFeatureRef As ExtraFeature, _
                           ByRef PackageExtraFeatureRef As PackageExtraFeature) As SOLTAVIK.Helm.Response.Result
        ' Stays Nothing only until either the Save call or the catch block assigns it, so every
        ' path that reaches the Return hands back a Result.
        Dim result As SOLTAVIK.Helm.Response.Result = Nothing
        ' Captured once so that the creation date and the last-modified date of the new object
        ' hold exactly the same instant.
        Dim currentDate As Date = DateTime.UtcNow

        Try
            ' The identifier is -1 because no row exists until the Save below runs. Every
            ' descriptive field is copied from the ExtraFeature template, and only Quantity comes
            ' from the caller. The template start date is converted to ticks here, while
            ' EndDateTicks is already a tick count, which matches how GetExtraFeatures later
            ' passes both dates as Long ticks. A null PackageRef or ExtraFeatureRef fails here and
            ' is handled by the catch below.
            PackageExtraFeatureRef = New PackageExtraFeature(-1, _
                                                             PackageRef.PackageId, _
                                                             ExtraFeatureRef.ExtraFeatureId, _
                                                             Quantity, _
                                                             ExtraFeatureRef.PlanId, _
                                                             ExtraFeatureRef.PlanTemplateId, _
                                                             ExtraFeatureRef.Name, _
                                                             ExtraFeatureRef.Description, _
                                                             ExtraFeatureRef.IsAvailable, _
                                                             ExtraFeatureRef.StartDateUTC.Ticks, _
                                                             ExtraFeatureRef.EndDateTicks, _
                                                             ExtraFeatureRef.IsAvailableToAllRoles, _
                                                             ExtraFeatureRef.AdditionTemplateId, _
                                                             ExtraFeatureRef.DeletionTemplateId, _
                                                             currentDate, _
                                                             currentDate)
            ' The parent must be set before Save so that the object is tied to its owning Package
            ' when it is persisted.
            PackageExtraFeatureRef.SetParent(PackageRef)
            ' Delegates persistence to the object itself. Its Result, whether success or failure,
            ' is what this method returns, and only the log line below depends on its status.
            result = PackageExtraFeatureRef.Save()
            ' On success the id logged is whatever the object reports after its Save. On failure
            ' the template's ExtraFeatureId is logged instead, because the new object has no
            ' usable id of its own.
            If result.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success Then
                SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Package Extra Feature Id {0}.", PackageExtraFeatureRef.PackageExtraFeatureId))
            Else
                SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Package Extra Feature based upon Extra Feature Id {0}.", ExtraFeatureRef.ExtraFeatureId))
            End If
        Catch ex As Exception
            SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Package Extra Feature.", ex.Message))
            ' Unlike the other methods, Create catches every exception type, so any failure while
            ' building or saving is reported as a Fail result with code 1 rather than being thrown
            ' to the caller. The ByRef object may still have been assigned before the failure.
            result = New SOLTAVIK.Helm.Response.Result()
            result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Fail _
                                , 1 _
                                , "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70" _
                                , "Generic")
            ' Only the stack trace goes into AdvancedErrors. The exception message appears only in
            ' the error log entry above.
            result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Package Extra Feature: {0}.", ex.StackTrace)
        End Try

        Return result
    End Function

    ''' <summary>The method used to retrieve the extra features assigned to a package.</summary>
    ''' <param name="PackageRef">A reference to a valid Package object.</param>
    ''' <param name="PackageExtraFeaturesRef">A reference to an uninitialized object of the type PackageExtraFeatureCollection.</param>
    ''' <returns>A SOLTAVIK.Helm.Response.Result object containing a reference to an initialized object of type PackageExtraFeatureCollection.</returns>
    Friend Function GetExtraFeatures(ByRef PackageRef As Package, _
                                     ByRef PackageExtraFeaturesRef As PackageExtraFeatureCollection) As SOLTAVIK.Helm.Response.Result
        ' Created up front with no response set. If the stored procedure returns a nonzero code,
        ' no branch calls SetResponse, and this bare Result is what gets returned.
        Dim result As New SOLTAVIK.Helm.Response.Result
        ' A new connection is made on every call and closed in Finally, so this method never
        ' shares a connection with other calls.
        Dim conn As New SqlConnection
        ' Starts as Nothing so the Finally block can tell whether Helm4DB ever produced a reader
        ' that needs disposing.
        Dim reader As IDataReader = Nothing
        Dim extraFeature As PackageExtraFeature = Nothing

        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeatures", "Attempting to retrieve Package Extra Features from the database.")
        ' The connection string comes from the shared HelmData instance, the same source used by
        ' every other method in this class.
        conn.ConnectionString = SOLTAVIK.Helm.Core.Data.HelmData.GetInstance().GetConnStr
        Try
            conn.Open()
            SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeatures", String.Format("Executing stored procedure PackageExtraFeaturesGet with parameters (@PackageId: {0}).", PackageRef.PackageId))
            ' A return value of 0 is treated as success, and only then is the ByRef reader read.
            ' Any other value skips the whole read-and-report block without raising an error.
            If Helm4DB.PackageExtraFeaturesGet(conn, _
                                               PackageRef.PackageId, _
                                               reader) = 0 Then
                ' Each row becomes one PackageExtraFeature appended to the caller's collection.
                ' Zero rows still counts as success and leaves the collection unchanged. Rows are
                ' appended, not substituted, so a collection that already holds items will keep
                ' them.
                While reader.Read()
                    ' CInt, CStr, CBool and CLng throw InvalidCastException on a DBNull column.
                    ' Only SqlException is caught below, so such an error propagates to the caller
                    ' after the Finally block has cleaned up.
                    Dim packageExtraFeatureId As Integer = CInt(reader("PackageExtraFeatureId"))
                    Dim packageId As Integer = CInt(reader("PackageId"))
                    Dim extraFeatureId As Integer = CInt(reader("ExtraFeatureId"))
                    Dim quantity As Integer = CInt(reader("Quantity"))
                    Dim planId As Integer = CInt(reader("PlanId"))
                    Dim planTemplateId As Integer = CInt(reader("PlanTemplateId"))
                    Dim name As String = CStr(reader("Name"))
                    Dim description As String = CStr(reader("Description"))
                    Dim isAvailable As Boolean = CBool(reader("IsAvailable"))
                    ' Start and end dates are kept as raw Long tick counts, while the creation and
                    ' modification dates below are rebuilt as Date values.
                    Dim startDateTicks As Long = CLng(reader("StartDate"))
                    Dim endDateTicks As Long = CLng(reader("EndDate"))
                    Dim isAvailableToAllRoles As Boolean = CBool(reader("IsAvailableToAllRoles"))
                    Dim additionTemplateId As Integer = CInt(reader("AdditionTemplateId"))
                    Dim deletionTemplateId As Integer = CInt(reader("DeletionTemplateId"))
                    Dim createdDateTicks As Long = CLng(reader("CreationDate"))
                    ' The stored ticks are taken as UTC. A value that Save wrote from
                    ' CreationDateUTC.Ticks therefore comes back as the same UTC instant, so the
                    ' round trip does not shift it by the local offset.
                    Dim createdDate As New Date(createdDateTicks, DateTimeKind.Utc)
                    Dim lastModifiedDateTicks As Long = CLng(reader("LastModifiedDate"))
                    Dim lastModifiedDate As New Date(lastModifiedDateTicks, DateTimeKind.Utc)

                    extraFeature = New PackageExtraFeature(packageExtraFeatureId, _
                                                           packageId, _
                                                           extraFeatureId, _
                                                           quantity, _
                                                           planId, _
                                                           planTemplateId, _
                                                           name, _
                                                           description, _
                                                           isAvailable, _
                                                           startDateTicks, _
                                                           endDateTicks, _
                                                           isAvailableToAllRoles, _
                                                           additionTemplateId, _
                                                           deletionTemplateId, _
                                                           createdDate, _
                                                           lastModifiedDate)
                    ' Every loaded item is linked back to the Package passed in, which is the same
                    ' parent linkage Create sets up for new items.
                    extraFeature.SetParent(PackageRef)
                    ' The collection must already exist: the caller has to pass an initialized
                    ' PackageExtraFeatureCollection, because this line calls Add on it and never
                    ' creates it. A Nothing reference raises an exception that is not caught here.
                    PackageExtraFeaturesRef.Add(extraFeature)
                End While
                ' The reader is closed once all rows are consumed. It is disposed again in
                ' Finally, which also covers the paths where this line is never reached.
                reader.Close()
                SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeatures", "The stored procedure PackageExtraFeaturesGet executed successfully.")
                ' Code 2 is the value used on every success path in this class. The extra argument
                ' names the stored procedure so the response can refer to it.
                result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success _
                                         , 2 _
                                         , "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70" _
                                         , "Generic" _
                                         , "storedprocedurename=PackageExtraFeaturesGet")
            End If
        Catch exSql As SqlException
            SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeatures", "The stored procedure PackageExtraFeaturesGet failed with the following exceptions...")
            result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Fail _
                                      , 3 _
                                      , "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70" _
                                      , "Generic" _
                                      , "storedprocedurename=PackageExtraFeaturesGet")
            ' A single SqlException can carry several SqlError entries, and each one is logged
            ' separately with its procedure, number and message.
            For Each myError As SqlError In exSql.Errors
                SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeatures", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", myError.Procedure, myError.Number, myError.Message))
            Next
            ' The package id is included so that a failed load can be traced to its package. The
            ' Result itself is marked Fail with code 3, the value used on every SqlException path
            ' in this class.
            result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Package Extra Features (Package Id: {0}): {1}", PackageRef.PackageId, exSql.StackTrace)
        Finally
            ' Runs on success, on a caught SQL error and on an uncaught conversion error alike, so
            ' the reader is released whichever way the method exits.
            If reader IsNot Nothing Then
                reader.Dispose()
            End If

            ' Close and Dispose run only when the connection reached the Open state. If Open
            ' itself threw, neither call is made here.
            If conn.State = ConnectionState.Open Then
                conn.Close()
                conn.Dispose()
            End If
        End Try

        ' On a nonzero return code from the stored procedure, this is the bare Result created at
        ' the start, with no status set.
        Return result
    End Function

    ''' <summary>The method used to get an existing object.</summary>
    ''' <param name="PackageExtraFeatureId">The unique identifier for the Package Extra Feature to be retrieved.</param>
    ''' <param name="PackageExtraFeatureRef">A reference to an uninitialized object of the type PackageExtraFeature.</param>
    ''' <returns>A SOLTAVIK.Helm.Response.Result object containing a reference to an initialized object of the type PackageExtraFeature.</returns>
    Friend Function GetExtraFeature(ByVal PackageExtraFeatureId As Integer, _
                                    ByRef PackageExtraFeatureRef As PackageExtraFeature) As SOLTAVIK.Helm.Response.Result
        ' Follows the same pattern as GetExtraFeatures: a Result with no status until a branch
        ' sets one, a private connection, and a reader released in Finally.
        Dim result As New SOLTAVIK.Helm.Response.Result
        Dim conn As New SqlConnection
        Dim reader As IDataReader = Nothing

        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeature", "Attempting to retrieve a Package Extra Feature from the database.")
        conn.ConnectionString = SOLTAVIK.Helm.Core.Data.HelmData.GetInstance().GetConnStr
        Try
            conn.Open()
            SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeature", String.Format("Executing stored procedure PackageExtraFeatureGet with parameters (@PackageExtraFeatureId: {0}).", PackageExtraFeatureId))
            ' Only a return code of 0 leads to reading. Any other code leaves both the Result and
            ' the ByRef object untouched.
            If Helm4DB.PackageExtraFeatureGet(conn, _
                                              PackageExtraFeatureId, _
                                              reader) = 0 Then
                ' At most one row is used. If no row matches the id, PackageExtraFeatureRef is
                ' left as the caller passed it, yet the method still reports Success below, so
                ' callers must check the reference as well as the status.
                If reader.Read() Then
                    Dim recordId As Integer = CInt(reader("PackageExtraFeatureId"))
                    Dim packageId As Integer = CInt(reader("PackageId"))
                    Dim extraFeatureId As Integer = CInt(reader("ExtraFeatureId"))
                    Dim quantity As Integer = CInt(reader("Quantity"))
                    Dim planId As Integer = CInt(reader("PlanId"))
                    Dim planTemplateId As Integer = CInt(reader("PlanTemplateId"))
                    Dim name As String = CStr(reader("Name"))
                    Dim description As String = CStr(reader("Description"))
                    Dim isAvailable As Boolean = CBool(reader("IsAvailable"))
                    Dim startDateTicks As Long = CLng(reader("StartDate"))
                    Dim endDateTicks As Long = CLng(reader("EndDate"))
                    Dim isAvailableToAllRoles As Boolean = CBool(reader("IsAvailableToAllRoles"))
                    Dim additionTemplateId As Integer = CInt(reader("AdditionTemplateId"))
                    Dim deletionTemplateId As Integer = CInt(reader("DeletionTemplateId"))
                    Dim createdDateTicks As Long = CLng(reader("CreationDate"))
                    Dim createdDate As New Date(createdDateTicks, DateTimeKind.Utc)
                    Dim lastModifiedDateTicks As Long = CLng(reader("LastModifiedDate"))
                    Dim lastModifiedDate As New Date(lastModifiedDateTicks, DateTimeKind.Utc)

                    ' Built from the same columns and conversions as in GetExtraFeatures, but
                    ' SetParent is not called here, because this method receives only an id and
                    ' has no Package to link to.
                    PackageExtraFeatureRef = New PackageExtraFeature(recordId, _
                                                                     packageId, _
                                                                     extraFeatureId, _
                                                                     quantity, _
                                                                     planId, _
                                                                     planTemplateId, _
                                                                     name, _
                                                                     description, _
                                                                     isAvailable, _
                                                                     startDateTicks, _
                                                                     endDateTicks, _
                                                                     isAvailableToAllRoles, _
                                                                     additionTemplateId, _
                                                                     deletionTemplateId, _
                                                                     createdDate, _
                                                                     lastModifiedDate)
                    ' Reached only when a row was read. When no row was found, the reader is
                    ' released by the Dispose call in Finally instead.
                    reader.Close()
                End If
                SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeature", "The stored procedure PackageExtraFeatureGet executed successfully.")
                ' Success is set whenever the procedure returned 0, whether or not a row was
                ' found.
                result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success _
                                         , 2 _
                                         , "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70" _
                                         , "Generic" _
                                         , "storedprocedurename=PackageExtraFeatureGet")
            End If
        Catch exSql As SqlException
            SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeature", "The stored procedure PackageExtraFeatureGet failed with the following exceptions...")
            result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Fail _
                                      , 3 _
                                      , "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70" _
                                      , "Generic" _
                                      , "storedprocedurename=PackageExtraFeatureGet")
            For Each myError As SqlError In exSql.Errors
                SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtraFeature", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", myError.Procedure, myError.Number, myError.Message))
            Next
            ' Unlike the collection version, this message does not include the requested id, but
            ' the id does appear in the debug entry written before the call.
            result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Package Extra Feature: {0}", exSql.StackTrace)
        Finally
            ' Disposes the reader whether it was closed above, left open because no row was found,
            ' or never created.
            If reader IsNot Nothing Then
                reader.Dispose()
            End If

            ' As in the other methods, closing depends on the connection having been opened
            ' successfully.
            If conn.State = ConnectionState.Open Then
                conn.Close()
                conn.Dispose()
            End If
        End Try

        Return result
    End Function

    ''' <summary>The method used to save a handle to an object to the database.</summary>
    ''' <param name="PackageExtraFeatureRef">A reference to a PackageExtraFeature object.</param>
    Friend Function Save(ByRef PackageExtraFeatureRef As PackageExtraFeature) As SOLTAVIK.Helm.Response.Result
        ' Save takes one of three paths: insert when the object is new, update when it exists and
        ' is dirty, and otherwise no database work at all.
        Dim result As New SOLTAVIK.Helm.Response.Result
        Dim conn As New SqlConnection
        ' Both variables are filled through the Helm4DB calls. recordCount is not inspected
        ' afterwards, so success depends only on the procedure's return code.
        Dim packageExtraFeatureId, recordCount As Integer
        ' Collects the parameter values into a single string so the debug entry shows exactly what
        ' was sent to the stored procedure.
        Dim parameterLog As New StringBuilder

        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Package Extra Feature data to the database.")
        ' For a new object, only the package id, extra feature id, quantity and creation ticks are
        ' sent. The name, description, dates and template ids that the object holds are not passed
        ' to the insert procedure.
        If PackageExtraFeatureRef.IsNew Then
            ' The connection string is assigned only inside the branch that actually uses the
            ' connection, so the no-op path never touches HelmData.
            conn.ConnectionString = SOLTAVIK.Helm.Core.Data.HelmData.GetInstance().GetConnStr
            Try
                parameterLog.AppendFormat("(@PackageId: {0}, @ExtraFeatureId: {1}, ", PackageExtraFeatureRef.PackageId, PackageExtraFeatureRef.ExtraFeatureId)
                parameterLog.AppendFormat("@Quantity: {0}, @CreationDate: {1})", PackageExtraFeatureRef.Quantity, PackageExtraFeatureRef.CreationDateUTC.Ticks)
                conn.Open()
                SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure PackageExtraFeatureAdd with parameters {0}.", parameterLog.ToString))
                ' The new row id comes back through packageExtraFeatureId. If the return code is
                ' not 0, nothing is reported and the flags stay as they were, so the object
                ' remains new and will be inserted again on the next Save.
                If Helm4DB.PackageExtraFeatureAdd(conn, _
                                                  PackageExtraFeatureRef.PackageId, _
                                                  PackageExtraFeatureRef.ExtraFeatureId, _
                                                  PackageExtraFeatureRef.Quantity, _
                                                  PackageExtraFeatureRef.CreationDateUTC.Ticks, _
                                                  packageExtraFeatureId, _
                                                  recordCount) = 0 Then
                    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure PackageExtraFeatureAdd executed successfully.")
                    result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success _
                             , 2 _
                             , "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70" _
                             , "Generic" _
                             , "storedprocedurename=PackageExtraFeatureAdd")
                    ' The new row id is passed back through the Result. This method does not write
                    ' it into the object, so callers that need it should read it from the Result.
                    result.SetInteger(packageExtraFeatureId)
                    ' Clearing both flags only after a successful insert is what makes the next
                    ' Save of an unchanged object a no-op, and a later change an update rather
                    ' than a second insert.
                    PackageExtraFeatureRef.IsNew = False
                    PackageExtraFeatureRef.IsDirty = False
                End If

            Catch exSql As SqlException
                SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure PackageExtraFeatureAdd failed with the following exceptions...")
                result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Fail _
                         , 3 _
                         , "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70" _
                         , "Generic" _
                         , "storedprocedurename=PackageExtraFeatureAdd")
                For Each myError As SqlError In exSql.Errors
                    SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", myError.Procedure, myError.Number, myError.Message))
                Next
                result.AdvancedErrors = String.Format("An exception occurred while attempting to add a Package Extra Feature: {0}", exSql.StackTrace)
            Finally
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try
        Else
            ' An existing object that is not dirty skips the database entirely. The Result is then
            ' returned with no status set, which callers should not read as a failure.
            If PackageExtraFeatureRef.IsDirty Then
                conn.ConnectionString = SOLTAVIK.Helm.Core.Data.HelmData.GetInstance().GetConnStr
                Try
                    ' Only the id, quantity and last-modified ticks are sent, so changes to any
                    ' other field of an existing object are not persisted by this path.
                    parameterLog.AppendFormat("(@PackageExtraFeatureId: {0}, @Quantity: {1}, ", PackageExtraFeatureRef.PackageExtraFeatureId, PackageExtraFeatureRef.Quantity)
                    parameterLog.AppendFormat("@LastModifiedDate: {0})", PackageExtraFeatureRef.LastModifiedDateUTC.Ticks)
                    conn.Open()
                    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure PackageExtraFeatureUpdate with parameters {0}.", parameterLog.ToString))
                    ' LastModifiedDateUTC is sent exactly as the object holds it. This method does
                    ' not refresh it, so whatever code marks the object dirty is responsible for
                    ' updating that date.
                    If Helm4DB.PackageExtraFeatureUpdate(conn, _
                                                         PackageExtraFeatureRef.PackageExtraFeatureId, _
                                                         PackageExtraFeatureRef.Quantity, _
                                                         PackageExtraFeatureRef.LastModifiedDateUTC.Ticks, _
                                                         recordCount) = 0 Then
                        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure PackageExtraFeatureUpdate executed successfully.")
                        result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success _
                                 , 2 _
                                 , "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70" _
                                 , "Generic" _
                                 , "storedprocedurename=PackageExtraFeatureUpdate")
                        ' The Result returns the existing id, so callers get an identifier back in
                        ' the same way whether Save inserted or updated.
                        result.SetInteger(PackageExtraFeatureRef.PackageExtraFeatureId)
                        ' Setting IsNew is redundant on this branch but harmless. Clearing IsDirty
                        ' means a second Save without further changes sends nothing.
                        PackageExtraFeatureRef.IsNew = False
                        PackageExtraFeatureRef.IsDirty = False
                    End If

                Catch exSql As SqlException
                    SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure PackageExtraFeatureUpdate failed with the following exceptions...")
                    result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Fail _
                             , 3 _
                             , "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70" _
                             , "Generic" _
                             , "storedprocedurename=PackageExtraFeatureUpdate")
                    For Each myError As SqlError In exSql.Errors
                        SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", myError.Procedure, myError.Number, myError.Message))
                    Next
                    result.AdvancedErrors = String.Format("An exception occurred while attempting to update a Package Extra Feature: {0}", exSql.StackTrace)
                Finally
                    ' Each branch closes its own connection in its own Finally, and the no-op path
                    ' never opens one.
                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                        conn.Dispose()
                    End If
                End Try
            End If
        End If

        Return result
    End Function

    ''' <summary>The method used to delete an object from the database.</summary>
    ''' <param name="PackageExtraFeatureRef">A reference to a PackageExtraFeature object.</param>
    ''' <returns>A SOLTAVIK.Helm.Response.Result object.</returns>
    Friend Function Delete(ByRef PackageExtraFeatureRef As PackageExtraFeature) As SOLTAVIK.Helm.Response.Result
        ' Delete always goes to the database, regardless of the IsNew and IsDirty flags. For an
        ' object that was never saved, the id passed is whatever the object holds, such as the -1
        ' given in Create.
        Dim result As New SOLTAVIK.Helm.Response.Result
        Dim conn As New SqlConnection
        ' Filled by the stored procedure call but never checked, so deleting an id that matches no
        ' row still reports success as long as the return code is 0.
        Dim recordCount As Integer

        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Package Extra Feature from the database.")
        conn.ConnectionString = SOLTAVIK.Helm.Core.Data.HelmData.GetInstance().GetConnStr
        Try
            conn.Open()
            SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure PackageExtraFeatureDelete with parameters (@PackageExtraFeatureId: {0}).", PackageExtraFeatureRef.PackageExtraFeatureId))
            ' Only the identifier is sent. The object itself is not modified or removed from any
            ' collection by this method.
            If Helm4DB.PackageExtraFeatureDelete(conn, _
                                                 PackageExtraFeatureRef.PackageExtraFeatureId, _
                                                 recordCount) = 0 Then
                SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure PackageExtraFeatureDelete executed successfully.")
                result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success _
                                         , 2 _
                                         , "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70" _
                                         , "Generic" _
                                         , "storedprocedurename=PackageExtraFeatureDelete")
                ' Returns the deleted id through the Result, following the same convention as
                ' Save.
                result.SetInteger(PackageExtraFeatureRef.PackageExtraFeatureId)
            End If

        Catch exSql As SqlException
            SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure PackageExtraFeatureDelete failed with the following exceptions...")
            result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Fail _
                      , 3 _
                      , "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70" _
                      , "Generic" _
                      , "storedprocedurename=PackageExtraFeatureDelete")
            For Each myError As SqlError In exSql.Errors
                SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", myError.Procedure, myError.Number, myError.Message))
            Next
            result.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Package Extra Feature: {0}", exSql.StackTrace)
        Finally
            ' Same cleanup rule as the other methods: close and dispose only a connection that
            ' reached the Open state.
            If conn.State = ConnectionState.Open Then
                conn.Close()
                conn.Dispose()
            End If
        End Try

        ' Holds Success with the id, Fail with code 3, or no status at all when the procedure
        ' returned a nonzero code.
        Return result
    End Function

#End Region

End Class
