' Maps service method records between ServiceMethod objects and the database through stored
' procedure wrappers on Helm4DB, offering create, single read, list read, insert-or-update and
' delete through one shared instance. Each database method builds its own SqlConnection from
' HelmData's connection string, opens it, calls one wrapper, treats a returned status of 0 as
' success, and reports the outcome through a Result holding a status and an error code. Save and
' Delete also put the object's key in that Result on success. SqlException is caught in those four
' methods, each SqlError is logged, and the stack trace is copied into AdvancedErrors; each
' Finally closes the connection if it is open. Create builds a fresh ServiceMethod flagged as new
' and hands persistence to that object's own Save, while Save here picks the add or update
' procedure from the IsNew and IsDirty flags.
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Data
Imports System.Text
Imports System.Data.SqlClient

''' <summary>
''' A class representing a data layer handler object used to perform data access 
''' operations for interfaces Service Method objects from the database
''' </summary>
''' <remarks>This class is used as a singleton</remarks>
Friend NotInheritable Class ServiceMethodEngine

#Region " Class Members Declarations "

    ''' <summary>
    ''' Holds the single instance handed out by GetInstance; it is created on the first call and
    ''' returned by every later call.
    ''' </summary>
    Private Shared _engine As ServiceMethodEngine
    ''' <summary>
    ''' Passed as the class argument of every Log call so entries from this engine can be told apart
    ''' from other classes.
    ''' </summary>
    Private Const ClassName As String = "ServiceMethodEngine"

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks>Made private, as the current class 
    ''' operates as a singleton</remarks>
    Private Sub New()
        ' Logs each construction; the constructor is private and only GetInstance calls it here,
        ' so the entry marks the first GetInstance call.
        Log.Debug( _
            "SOLTAVIK.Helm.Core.dll", ClassName, _
                "Constructor", _
                    "Creating a new object instance.")
    End Sub

    ''' <summary>
    ''' Returns an instance of current class (singleton)
    ''' </summary>
    ''' <remarks>This method should be the only
    ''' way the current class can be instantiated</remarks>
    Public Shared Function GetInstance() As ServiceMethodEngine
        ' Create a new instance, if not already created
        If (_engine Is Nothing) Then
            ' Lazy creation: the instance is built only when _engine is still Nothing.
            _engine = New ServiceMethodEngine
        End If

        ' Return the instance
        Return _engine

    End Function

#End Region

#Region " CRUD METHODS "

    ''' <summary>
    ''' Builds a new ServiceMethod from the given service and module method, marks it as new and
    ''' asks it to save itself, returning that save's Result. ServiceMethodRef is ByRef and is
    ''' replaced with the new object even when saving fails, so the caller can still inspect what
    ''' was attempted. The two Boolean flags are copied onto the object unchanged. ServiceBaseRef
    ''' and ModuleMethodRef are dereferenced in the first log call, which runs before the Try, so
    ''' both must be non-null.
    ''' </summary>
    Friend Function Create( _
       ByRef ServiceBaseRef As ServiceBase, _
       ByRef ModuleMethodRef As ModuleMethod, _
       ByVal IsSubDomainListRequired As Boolean, _
       ByVal IsDomainAliasListRequired As Boolean, _
       ByRef ServiceMethodRef As ServiceMethod _
    ) As Result

        Dim MyConnection As New SqlConnection
        ' One UTC timestamp is read once so the new object's creation and last-modified dates are
        ' identical, rather than differing by the time between two reads of the clock.
        Dim DateNow As DateTime = DateTime.UtcNow
        ' Stays Nothing until Save returns or the catch builds a failure Result.
        Dim LocalResultRef As Result = Nothing
        'Return value of the operation

        Log.Debug( _
            "SOLTAVIK.Helm.Core.dll", ClassName, _
            "Create", _
            String.Format( _
                "Attempting to create Service Method {0} for Service Id {1}.", _
                    ModuleMethodRef.Name, _
                    ServiceBaseRef.ServiceId _
            ) _
        )

        ' Any exception from the constructor, the IsNew setter or Save is caught here, not only
        ' SqlException, and becomes a Failure Result, so Create does not throw once inside this
        ' block.
        Try

            ' create new service object
            ServiceMethodRef = New ServiceMethod( _
                ServiceBaseRef.ServiceId, _
                ModuleMethodRef.MethodId, _
                ModuleMethodRef.ModuleGuid, _
                ModuleMethodRef.Name, _
                ModuleMethodRef.GetFriendlyName(False), _
                ModuleMethodRef.IsReadOnly, _
                IsSubDomainListRequired, _
                IsDomainAliasListRequired, DateNow, DateNow)

            ' set the new flag for the service object
            ServiceMethodRef.IsNew = True

            ' create a new service object
            LocalResultRef = ServiceMethodRef.Save()

            ' Success is judged only from the Status of the Result returned by Save; any other
            ' status is logged and that Result is returned as it came back.
            If LocalResultRef.Status = ResponseStatus.Success Then
                ' Logged after Save, so the identity and name are read from the saved object.
                Log.Debug( _
                    "SOLTAVIK.Helm.Core.dll", ClassName, _
                    "Create", _
                    String.Format( _
                        "Successfully created Service Method (Identity: {0}, Name: {1}).", _
                            ServiceMethodRef.MethodId, _
                            ServiceMethodRef.Name _
                    ) _
                )

            Else
                ' The failure details stay in the Result returned by Save; only the method name is
                ' logged here.
                Log.Debug( _
                    "SOLTAVIK.Helm.Core.dll", ClassName, _
                    "Create", _
                    String.Format( _
                        "Failed to create Service Method {0}.", _
                        ModuleMethodRef.Name))
            End If

        Catch ex As Exception

            ' The exception message goes to the log, while the stack trace goes into
            ' AdvancedErrors below, so the two together describe the exception.
            Log.Error( _
                "SOLTAVIK.Helm.Core.dll", ClassName, _
                "Create", _
                String.Format( _
                    "The exception {0} occurred while attempting to create a Service Method.", _
                        ex.Message _
                ) _
            )

            ' A fresh Result is built because LocalResultRef may still be Nothing if the exception
            ' came before Save returned.
            LocalResultRef = New Result()
            ' GenericError here, unlike the SQLServerException code used by the other methods,
            ' because the caught exception may be of any type.
            LocalResultRef.SetResponse( _
                ResponseStatus.Failure, _
                ErrorCodes.GenericError, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic")

            LocalResultRef.AdvancedErrors = _
                String.Format( _
                    "The following exception occurred while " & _
                    "attempting to create a Service Method: {0}.", _
                    ex.StackTrace)

        End Try

        ' Returns either the Result from Save or the failure Result built in the catch.
        Return LocalResultRef

    End Function

    ''' <summary>
    ''' Reads one service method identified by service id and provider method id through
    ''' ServiceMethodGet and, when a row comes back, replaces ServiceMethodRef with an object built
    ''' from it. Status 0 is reported as success whether or not a row was found, so a missing row
    ''' shows only as ServiceMethodRef keeping its incoming value.
    ''' </summary>
    Friend Function GetMethod( _
        ByVal ServiceId As Integer, _
        ByVal ProviderMethodId As Integer, _
        ByRef ServiceMethodRef As ServiceMethod _
    ) As Result

        ' Starts unset; it receives a response only when the procedure returns status 0 or a
        ' SqlException is caught.
        Dim LocalResultRef As New SOLTAVIK.Helm.Response.Result()
        'Return value of the operation

        Dim MyConnection As New SqlConnection
        ' Passed to ServiceMethodGet and read afterwards; starting at Nothing lets the Finally
        ' block skip Dispose when no reader was obtained.
        Dim MyReader As IDataReader = Nothing

        Log.Debug( _
            "SOLTAVIK.Helm.Core.dll", ClassName, _
            "GetMethod", _
            "Attempting to retrieve a Service Method from the database.")

        ' Create connection string
        MyConnection.ConnectionString = _
            HelmData.GetInstance.GetConnStr()

        ' Only SqlException is caught; other exceptions, such as InvalidCastException from a CType
        ' on a NULL column, leave the method after the Finally block has run.
        Try

            ' open connection with database
            MyConnection.Open()

            ' Parameters are logged before the call so a failing call still leaves its inputs in
            ' the log.
            Log.Debug( _
                "SOLTAVIK.Helm.Core.dll", ClassName, _
                "GetMethod", _
                String.Format( _
                    "Executing stored procedure ServiceMethodGet " & _
                    "with parameters (@ServiceId: {0}, @ProviderMethodId: {1}).", _
                    ServiceId, ProviderMethodId))

            ' Retrieve the service method from the
            ' database store using an active connection
            Dim Status As Integer = _
                Helm4DB.ServiceMethodGet( _
                    MyConnection, ServiceId, ProviderMethodId, MyReader)

            ' A status of 0 is the only value treated as success; any other value skips both the
            ' row read and SetResponse, so the Result returns as constructed.
            If Status = 0 Then

                ' Has the service method been read?
                If (MyReader.Read()) Then

                    ' ProviderMethodId fills the same constructor position that Create fills with
                    ' ModuleMethodRef.MethodId. Dates are stored as Long tick counts and rebuilt
                    ' as UTC DateTime values; one tick is 100 nanoseconds, so two stored values
                    ' differing by 600,000,000 are one minute apart.
                    ServiceMethodRef = New ServiceMethod( _
                        CType(MyReader("ServiceId"), Integer), _
                        CType(MyReader("ProviderMethodId"), Integer), _
                        CType(MyReader("ProviderGuid"), Guid), _
                        CType(MyReader("MethodName"), String), _
                        CType(MyReader("FriendlyName"), String), _
                        CType(MyReader("IsReadOnly"), Boolean), _
                        CType(MyReader("IsSubDomainsRequired"), Boolean), _
                        CType(MyReader("IsDomainAliasesRequired"), Boolean), _
                        New DateTime(CType(MyReader("CreationDate"), Long), DateTimeKind.Utc), _
                        New DateTime(CType(MyReader("LastModifiedDate"), Long), DateTimeKind.Utc))

                    ' close the db reader
                    MyReader.Close()

                End If

                ' This entry and the success response below are written whether or not a row was
                ' read.
                Log.Debug( _
                    "SOLTAVIK.Helm.Core.dll", ClassName, _
                    "GetMethod", _
                    "The stored procedure ServiceMethodGet " & _
                    "executed successfully.")

                ' The last argument names the stored procedure, so the Result shows which
                ' procedure ran.
                LocalResultRef.SetResponse( _
                   ResponseStatus.Success, _
                   ErrorCodes.TaskExecutedSuccessfully, _
                   "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                   "Generic", _
                   "storedprocedurename=ServiceMethodGet")

            End If

        Catch sqlex As SqlException

            ' One summary entry comes first; the loop below adds one entry per SQL error.
            Log.Error( _
                "SOLTAVIK.Helm.Core.dll", ClassName, _
                "GetMethod", _
                "The stored procedure ServiceMethodGet " & _
                "failed with the following exceptions...")

            ' SQLServerException separates database failures from the GenericError used by Create.
            LocalResultRef.SetResponse( _
                ResponseStatus.Failure, _
                ErrorCodes.SQLServerException, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic", _
                "storedprocedurename=ServiceMethodGet")

            ' A SqlException can carry several SqlError entries; each is logged with its
            ' procedure, number and message.
            For Each sqlErr As SqlError In sqlex.Errors

                Log.Error( _
                    "SOLTAVIK.Helm.Core.dll", ClassName, _
                    "GetMethod", _
                    String.Format( _
                        "Procedure: {0}, Error Number: {1}, Message: {2}.", _
                            sqlErr.Procedure, _
                            sqlErr.Number, _
                            sqlErr.Message _
                    ) _
                )

            Next

            ' Only the stack trace goes into AdvancedErrors; the individual SQL error details
            ' exist only in the log entries above.
            LocalResultRef.AdvancedErrors = _
                String.Format( _
                    "An exception occurred while attempting to " & _
                    "retrieve a Service Method: {0}", _
                    sqlex.StackTrace)

        Finally

            ' close the reader
            If (Not (MyReader Is Nothing)) Then MyReader.Dispose()

            ' lose the connection
            If (MyConnection.State = ConnectionState.Open) Then

                ' The reader was disposed just above, before its connection is closed; Close and
                ' Dispose run only when the connection reached the Open state, so if Open threw,
                ' neither runs.
                MyConnection.Close()
                MyConnection.Dispose()

            End If

        End Try

        ' Returns Success, Failure, or the untouched Result when the status was non-zero.
        Return LocalResultRef

    End Function

    ''' <summary>
    ''' Reads every service method of one service through ServiceMethodsGet and appends each row as
    ''' a ServiceMethod to ServiceMethodsRef. The collection is not cleared first, so rows are added
    ''' to whatever it already holds, and it must already exist because Add is called on it
    ''' directly. With status 0 and no rows the collection is left unchanged and success is still
    ''' reported.
    ''' </summary>
    Friend Function GetMethods( _
        ByVal ServiceId As Integer, _
        ByRef ServiceMethodsRef As ServiceMethodCollection _
    ) As Result

        ' As in GetMethod, this stays unset unless the status is 0 or a SqlException is caught.
        Dim LocalResultRef As New SOLTAVIK.Helm.Response.Result()
        'Return value of the operation

        Dim MyConnection As New SqlConnection
        Dim MyReader As IDataReader = Nothing
        Dim Status As Integer

        ' Reused as the loop variable, but each row gets its own new object, so every entry added
        ' to the collection is distinct.
        Dim CurrentServiceMethod As ServiceMethod = Nothing

        Log.Debug( _
            "SOLTAVIK.Helm.Core.dll", ClassName, _
            "GetMethods", _
            "Attempting to retrieve Service Methods from the database.")

        ' Create connection string
        MyConnection.ConnectionString = _
            HelmData.GetInstance.GetConnStr()

        ' Only SqlException is caught; a cast failure on any row ends the method after Finally,
        ' with the rows read before it already in the collection.
        Try

            ' open connection with database
            MyConnection.Open()

            Log.Debug( _
                "SOLTAVIK.Helm.Core.dll", ClassName, _
                "GetMethods", _
                String.Format( _
                    "Executing stored procedure ServiceMethodsGet " & _
                    "with parameters (@ServiceId: {0}).", _
                    ServiceId))

            ' Retrieve the list of methods for a service from the database 
            ' store using an active connection
            Status = Helm4DB.ServiceMethodsGet( _
                MyConnection, ServiceId, MyReader)

            ' A non-zero status leaves both the collection and the Result untouched.
            If (Status = 0) Then

                ' Read each service method
                While (MyReader.Read)

                    ' Same column-to-constructor mapping as GetMethod, including the tick-based
                    ' UTC dates; the two must change together when columns change.
                    CurrentServiceMethod = New ServiceMethod( _
                        CType(MyReader("ServiceId"), Integer), _
                        CType(MyReader("ProviderMethodId"), Integer), _
                        CType(MyReader("ProviderGuid"), Guid), _
                        CType(MyReader("MethodName"), String), _
                        CType(MyReader("FriendlyName"), String), _
                        CType(MyReader("IsReadOnly"), Boolean), _
                        CType(MyReader("IsSubDomainsRequired"), Boolean), _
                        CType(MyReader("IsDomainAliasesRequired"), Boolean), _
                        New DateTime(CType(MyReader("CreationDate"), Long), DateTimeKind.Utc), _
                        New DateTime(CType(MyReader("LastModifiedDate"), Long), DateTimeKind.Utc))

                    ' Add the new service method to 
                    ' the service methods collection
                    ServiceMethodsRef.Add(CurrentServiceMethod)

                End While

                ' close the db reader
                MyReader.Close()

                Log.Debug( _
                    "SOLTAVIK.Helm.Core.dll", ClassName, _
                    "GetMethods", _
                    "The stored procedure ServiceMethodsGet " & _
                    "executed successfully.")

                ' Success is set once, after the whole result set has been read, whatever the row
                ' count.
                LocalResultRef.SetResponse( _
                    ResponseStatus.Success, _
                    ErrorCodes.TaskExecutedSuccessfully, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", _
                    "storedprocedurename=ServiceMethodsGet")

            End If

        Catch sqlex As SqlException

            Log.Error( _
                "SOLTAVIK.Helm.Core.dll", ClassName, _
                "GetMethods", _
                "The stored procedure ServiceMethodsGet " & _
                "failed with the following exceptions...")

            LocalResultRef.SetResponse( _
                ResponseStatus.Failure, _
                ErrorCodes.SQLServerException, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic", _
                "storedprocedurename=ServiceMethodsGet")

            ' Each SqlError in the exception is logged separately, as in GetMethod.
            For Each sqlErr As SqlError In sqlex.Errors

                Log.Error( _
                    "SOLTAVIK.Helm.Core.dll", ClassName, _
                    "GetMethods", _
                    String.Format( _
                        "Procedure: {0}, Error Number: {1}, Message: {2}.", _
                            sqlErr.Procedure, _
                            sqlErr.Number, _
                            sqlErr.Message _
                    ) _
                )

            Next

            ' This message also carries ServiceId, so the failing service can be identified from
            ' the Result alone.
            LocalResultRef.AdvancedErrors = _
                String.Format( _
                    "An exception occurred while attempting to retrieve " & _
                    "Service Methods (Service Id: {0}): {1}", _
                    ServiceId, _
                    sqlex.StackTrace)

        Finally

            ' close the reader
            If (Not (MyReader Is Nothing)) Then MyReader.Dispose()

            ' lose the connection
            If (MyConnection.State = ConnectionState.Open) Then

                ' Runs only if the connection was opened; the reader was disposed first.
                MyConnection.Close()
                MyConnection.Dispose()

            End If

        End Try

        Return LocalResultRef

    End Function

    ''' <summary>
    ''' Writes a ServiceMethod to the database: IsNew selects ServiceMethodAdd, otherwise IsDirty
    ''' selects ServiceMethodUpdate, and with neither flag set no connection is opened and the
    ''' Result returns as constructed. IsNew is checked first, so an object that is both new and
    ''' dirty is added, not updated. After status 0 both flags are cleared, so a second Save without
    ''' further changes does nothing. Only ServiceId, MethodId, the two list flags and one date are
    ''' sent to either procedure.
    ''' </summary>
    Friend Function Save(ByRef ServiceMethodRef As ServiceMethod) As Result

        Dim LocalResultRef As New SOLTAVIK.Helm.Response.Result()
        'Return value of the operation

        Dim MyConnection As New SqlConnection
        Dim Status As Integer
        Dim ServiceMethodLogId As Integer
        ' Collects parameter values for one debug entry; the insert branch records CreationDateUTC
        ' ticks and the update branch LastModifiedDateUTC ticks, matching the date each procedure
        ' receives.
        Dim LogSB As New StringBuilder

        Log.Debug( _
            "SOLTAVIK.Helm.Core.dll", ClassName, _
            "Save", _
            "Attempting to save Servie Method data to the database.")

        If (ServiceMethodRef.IsNew = True) Then

            ' Create connection string
            MyConnection.ConnectionString = _
                HelmData.GetInstance().GetConnStr()

            Try

                ' create the string builder with the trace
                LogSB.AppendFormat( _
                    "(@ServiceId: {0}, @ProviderMethodId: {1}, ", _
                    ServiceMethodRef.ServiceId, ServiceMethodRef.MethodId)

                LogSB.AppendFormat( _
                    "@IsSubDomainsRequired: {0}, @IsDomainAliasesRequired: {1}, ", _
                    ServiceMethodRef.IsSubDomainListRequired, _
                    ServiceMethodRef.IsDomainAliasListRequired)

                ' Dates are logged as raw Ticks, the same Long value passed to the procedure, so
                ' log entries can be compared directly with stored values.
                LogSB.AppendFormat( _
                    "@CreationDate: {0})", _
                    ServiceMethodRef.CreationDateUTC.Ticks)

                ' open connection with database
                MyConnection.Open()

                ' Written after Open succeeds; if Open throws a SqlException, only the catch
                ' entries appear.
                Log.Debug( _
                    "SOLTAVIK.Helm.Core.dll", ClassName, _
                    "Save", _
                    String.Format( _
                        "Executing stored procedure ServiceMethodAdd " & _
                        "with parameters {0}.", _
                            LogSB.ToString()))

                ' create the new service method with the data store
                Status = Helm4DB.ServiceMethodAdd( _
                    MyConnection, _
                    ServiceMethodRef.ServiceId, _
                    ServiceMethodRef.MethodId, _
                    ServiceMethodRef.IsSubDomainListRequired, _
                    ServiceMethodRef.IsDomainAliasListRequired, _
                    ServiceMethodRef.CreationDateUTC.Ticks, _
                    ServiceMethodLogId)

                ' Only status 0 counts; otherwise the flags stay set and the Result is left unset,
                ' so the object can be saved again by the same path.
                If (Status = 0) Then

                    Log.Debug( _
                        "SOLTAVIK.Helm.Core.dll", ClassName, _
                        "Save", _
                        "The stored procedure ServiceMethodAdd executed successfully.")


                    LocalResultRef.SetResponse( _
                        ResponseStatus.Success, _
                        ErrorCodes.TaskExecutedSuccessfully, _
                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                        "Generic", _
                        "storedprocedurename=ServiceMethodAdd")

                    ' The object's Key travels back in the Result so the caller can tell which
                    ' record was written.
                    LocalResultRef.SetString(ServiceMethodRef.Key)

                    ' we can turn off the object flags 
                    ' here, since the DB call succeeded
                    ServiceMethodRef.IsNew = False
                    ' Flags are cleared only on status 0, so a failed insert stays marked as new
                    ' and a retry takes the add path again.
                    ServiceMethodRef.IsDirty = False

                End If

            Catch sqlex As SqlException

                Log.Error( _
                    "SOLTAVIK.Helm.Core.dll", ClassName, _
                    "Save", _
                    "The stored procedure ServiceMethodAdd " & _
                    "failed with the following exceptions...")

                ' Same failure response shape as the read methods, naming ServiceMethodAdd.
                LocalResultRef.SetResponse( _
                    ResponseStatus.Failure, _
                    ErrorCodes.SQLServerException, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", _
                    "storedprocedurename=ServiceMethodAdd")

                For Each sqlErr As SqlError In sqlex.Errors

                    Log.Error( _
                        "SOLTAVIK.Helm.Core.dll", ClassName, _
                        "Save", _
                        String.Format( _
                            "Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                sqlErr.Procedure, _
                                sqlErr.Number, _
                                sqlErr.Message _
                        ) _
                    )

                Next

                ' Stack trace only; the SQL error details are in the log entries above.
                LocalResultRef.AdvancedErrors = _
                    String.Format( _
                        "An exception occurred while attempting to " & _
                        "add a Service Method: {0}", _
                        sqlex.StackTrace)

            Finally

                ' lose the connection
                If (MyConnection.State = ConnectionState.Open) Then

                    ' The write paths use no reader, so only the connection needs closing.
                    MyConnection.Close()
                    MyConnection.Dispose()

                End If

            End Try

        ElseIf (ServiceMethodRef.IsDirty = True) Then

            ' Create connection string
            MyConnection.ConnectionString = _
                HelmData.GetInstance().GetConnStr()

            ' Reached only when IsNew is not True and IsDirty is True.
            Try

                ' Create the string builder with the trace
                LogSB.AppendFormat( _
                    "(@ServiceId: {0}, @ProviderMethodId: {1}, ", _
                        ServiceMethodRef.ServiceId, _
                        ServiceMethodRef.MethodId)

                LogSB.AppendFormat( _
                    "@IsSubDomainsRequired: {0}, @IsDomainAliasesRequired: {1}, ", _
                        ServiceMethodRef.IsSubDomainListRequired, _
                        ServiceMethodRef.IsDomainAliasListRequired)

                ' The value already on the object is sent; this method does not refresh the
                ' last-modified date before updating.
                LogSB.AppendFormat( _
                    "@LastModifiedDate: {0})", _
                        ServiceMethodRef.LastModifiedDateUTC.Ticks)

                ' open connection with database
                MyConnection.Open()

                Log.Debug( _
                    "SOLTAVIK.Helm.Core.dll", ClassName, _
                    "Save", _
                    String.Format( _
                        "Executing stored procedure ServiceMethodUpdate " & _
                        "with parameters {0}.", _
                            LogSB.ToString()))

                ' update the service method with the data store (using an active connection)
                Status = Helm4DB.ServiceMethodUpdate( _
                    MyConnection, _
                    ServiceMethodRef.ServiceId, _
                    ServiceMethodRef.MethodId, _
                    ServiceMethodRef.IsSubDomainListRequired, _
                    ServiceMethodRef.IsDomainAliasListRequired, _
                    ServiceMethodRef.LastModifiedDateUTC.Ticks, _
                    ServiceMethodLogId)

                ' As in the insert branch, a non-zero status leaves the flags set and the Result
                ' unset.
                If (Status = 0) Then

                    Log.Debug( _
                        "SOLTAVIK.Helm.Core.dll", ClassName, _
                        "Save", _
                        "The stored procedure ServiceMethodUpdate " & _
                        "executed successfully.")

                    LocalResultRef.SetResponse( _
                        ResponseStatus.Success, _
                        ErrorCodes.TaskExecutedSuccessfully, _
                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                        "Generic", _
                        "storedprocedurename=ServiceMethodUpdate")

                    ' Returns the Key, as the insert branch does, so callers handle both outcomes
                    ' the same way.
                    LocalResultRef.SetString(ServiceMethodRef.Key)

                    ' we can turn off the object flags 
                    ' here, since the DB call succeeded
                    ServiceMethodRef.IsNew = False
                    ' IsNew was already not True on this branch; both branches end with the object
                    ' marked clean.
                    ServiceMethodRef.IsDirty = False

                End If

            Catch sqlex As SqlException

                Log.Error( _
                    "SOLTAVIK.Helm.Core.dll", ClassName, _
                    "Save", _
                    "The stored procedure ServiceMethodUpdate " & _
                    "failed with the following exceptions...")

                ' Names ServiceMethodUpdate so the failing procedure can be read from the Result.
                LocalResultRef.SetResponse( _
                    ResponseStatus.Failure, _
                    ErrorCodes.SQLServerException, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", _
                    "storedprocedurename=ServiceMethodUpdate")

                For Each sqlErr As SqlError In sqlex.Errors

                    Log.Error( _
                        "SOLTAVIK.Helm.Core.dll", ClassName, _
                        "Save", _
                        String.Format( _
                            "Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                sqlErr.Procedure, _
                                sqlErr.Number, _
                                sqlErr.Message))

                Next

                ' Stack trace only, as in the other handlers.
                LocalResultRef.AdvancedErrors = _
                    String.Format( _
                        "An exception occurred while attempting to " & _
                        "update a Service Method: {0}", _
                        sqlex.StackTrace)

            Finally

                ' lose the connection
                If (MyConnection.State = ConnectionState.Open) Then

                    ' Runs only if Open succeeded.
                    MyConnection.Close()
                    MyConnection.Dispose()

                End If

            End Try

        End If

        ' Returns Success with the Key, Failure with SQL details, or the unset Result when no
        ' branch ran or the status was non-zero.
        Return LocalResultRef

    End Function

    ''' <summary>
    ''' Deletes the record matching the object's ServiceId and MethodId through ServiceMethodDelete
    ''' and returns the object's Key on status 0. The object itself is not changed: its IsNew and
    ''' IsDirty flags stay as they were, so a later Save on it would still follow those flags.
    ''' </summary>
    Friend Function Delete(ByRef ServiceMethodRef As ServiceMethod) As Result

        Dim LocalResultRef As New SOLTAVIK.Helm.Response.Result()
        'Return value of the operation

        Dim MyConnection As New SqlConnection
        Dim ServiceMethodDeleteLogId As Integer
        Dim Status As Integer

        Log.Debug( _
            "SOLTAVIK.Helm.Core.dll", ClassName, _
            "Delete", _
            "Attempting to delete a Service Method from the database.")

        ' Create connection string
        MyConnection.ConnectionString = _
            HelmData.GetInstance().GetConnStr()

        ' Only SqlException is caught; any other exception leaves the method after the Finally
        ' block.
        Try

            ' open connection with database
            MyConnection.Open()

            Log.Debug( _
                "SOLTAVIK.Helm.Core.dll", ClassName, _
                "Delete", _
                String.Format( _
                    "Executing stored procedure ServiceMethodDelete " & _
                    "with parameters (@ServiceId: {0}, MethodId: {1}).", _
                        ServiceMethodRef.ServiceId, _
                        ServiceMethodRef.MethodId))

            ' Delete Service Method from the data store
            ' based on Service Method Id
            Status = Helm4DB.ServiceMethodDelete(MyConnection, _
                ServiceMethodRef.ServiceId, _
                    ServiceMethodRef.MethodId, _
                        ServiceMethodDeleteLogId)

            ' A non-zero status returns the unset Result and logs nothing further.
            If (Status = 0) Then

                Log.Debug( _
                    "SOLTAVIK.Helm.Core.dll", ClassName, _
                    "Delete", _
                    "The stored procedure ServiceMethodDelete " & _
                    "executed successfully.")

                LocalResultRef.SetResponse( _
                    ResponseStatus.Success, _
                    ErrorCodes.TaskExecutedSuccessfully, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", _
                    "storedprocedurename=ServiceMethodDelete")

                ' The Key comes from the in-memory object, which still holds it after the row is
                ' removed.
                LocalResultRef.SetString(ServiceMethodRef.Key)

            End If

        Catch sqlex As SqlException

            Log.Error( _
                "SOLTAVIK.Helm.Core.dll", ClassName, _
                "Delete", _
                "The stored procedure ServiceMethodDelete " & _
                "failed with the following exceptions...")

            ' Same failure response shape as the other methods, naming ServiceMethodDelete.
            LocalResultRef.SetResponse( _
                ResponseStatus.Failure, _
                ErrorCodes.SQLServerException, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic", _
                "storedprocedurename=ServiceMethodDelete")

            For Each sqlErr As SqlError In sqlex.Errors

                Log.Error( _
                    "SOLTAVIK.Helm.Core.dll", ClassName, _
                    "Delete", _
                    String.Format( _
                        "Procedure: {0}, Error Number: {1}, Message: {2}.", _
                            sqlErr.Procedure, _
                            sqlErr.Number, _
                            sqlErr.Message _
                    ) _
                )

            Next

            ' Stack trace only; the per-error details were logged above.
            LocalResultRef.AdvancedErrors = _
                String.Format( _
                    "An exception occurred while attempting to " & _
                    "delete a Service Method: {0}", _
                    sqlex.StackTrace)

        Finally

            ' lose the connection
            If (MyConnection.State = ConnectionState.Open) Then

                ' Runs only if the connection reached the Open state.
                MyConnection.Close()
                MyConnection.Dispose()

            End If

        End Try

        ' Returns Success with the Key, Failure with SQL details, or the unset Result for a
        ' non-zero status.
        Return LocalResultRef

    End Function
#End Region

End Class
