' Reads and writes server extension method parameters in the Helm database through Helm4DB stored
' procedure wrappers, and reports every outcome as a Result whose code, category and procedure
' name describe what happened. Create builds a new parameter and saves it through the object's own
' Save. The module GUID, version and server come from a ServerExtensionMethod; the parameter id
' and all descriptive fields come from a ProviderMethodParameter. GetParameter and GetParameters
' turn reader rows into objects, mapping a sentinel regex string to no pattern and tick counts to
' UTC dates. Save and Delete address a row by the same five-part key: extension GUID, version,
' server, provider method and parameter id. Each database method opens its own connection from
' HelmData and hands objects back through ByRef arguments.
Imports System.Data.SqlClient
Imports System.Guid
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Data
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Holds only Shared members and a constant, so it keeps no state between calls, and each database
''' method can be called in any order because it opens and releases its own connection.
''' </summary>
Friend NotInheritable Class ServerExtensionMethodParameterEngine

#Region "Global Constants"
    ''' <summary>
    ''' Passed as the class label in every Log call below, so log entries from these methods can be
    ''' filtered by class.
    ''' </summary>
    Private Const ClassName As String = "ServerExtensionMethodParameterEngine"
#End Region

#Region "Shared Constructors"
    ''' <summary>
    ''' A Shared constructor runs once, before the first use of any Shared member, so this debug
    ''' entry appears once per application domain rather than once per call.
    ''' </summary>
    Shared Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub
#End Region

#Region "Methods"

''' <summary>
''' Create a server Extension Method Parameter based on a Provider Method Parameter.
''' </summary>
''' <param name="ServerExtensionMethodRef">The Extension Method to base this Parameter on.</param>
''' <param name="ProviderMethodParameterRef">The Provider Method Parameter to base this Parameter on.</param>
''' <param name="ServerExtensionMethodParameterRef">A reference to a Server Extension Method Parameter object instance.</param>
''' <returns>A Result object.</returns>
''' <remarks>
''' The object passed by reference is created in this method and will be a new object instance
''' filled with the data of the Extension Method and the Provider Method Parameter. The new
''' object is saved by this method.
''' </remarks>
    Friend Overloads Shared Function Create(ByRef ServerExtensionMethodRef As ServerExtensionMethod, ByRef ProviderMethodParameterRef As ProviderMethodParameter, ByRef ServerExtensionMethodParameterRef As ServerExtensionMethodParameter) As Result

        ' Stays Nothing until Save returns or the Catch block builds a failure Result; both the
        ' normal path and the exception path assign it before the Return.
        Dim ResultRef As Result = Nothing
        ' Read once so that the creation and last-modified timestamps given to the new object are
        ' identical and both in UTC.
        Dim DateTimeRightNow As DateTime = DateTime.UtcNow

        ' The log call reads ProviderMethodParameterRef.Name and ServerExtensionMethodRef.MethodId
        ' before the Try, so both arguments must be non-Nothing; otherwise the exception reaches
        ' the caller instead of becoming a failure Result.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Starting creation of Server Extension Method Parameter {0} for Method Id {1}.", ProviderMethodParameterRef.Name, ServerExtensionMethodRef.MethodId))
        ' The new object takes its key from both sources: ParameterId and ProviderMethodId from
        ' the provider parameter, and ModuleGuid, Version and ServerId from the extension method.
        ' Name, friendly name via GetFriendlyName(False), type, reference GUID, regex, limits,
        ' default, possible values and tag settings are copied from the provider parameter.
        Try
            'Create a new object.
            ServerExtensionMethodParameterRef = New ServerExtensionMethodParameter(ProviderMethodParameterRef.ParameterId, ProviderMethodParameterRef.ProviderMethodId, ServerExtensionMethodRef.ModuleGuid, ServerExtensionMethodRef.Version, ServerExtensionMethodRef.ServerId, ProviderMethodParameterRef.Name, ProviderMethodParameterRef.GetFriendlyName(False), ProviderMethodParameterRef.Type, ProviderMethodParameterRef.ReferenceGuid, ProviderMethodParameterRef.RegularExpression, ProviderMethodParameterRef.MinimumValue, ProviderMethodParameterRef.MaximumValue, ProviderMethodParameterRef.DefaultValue, ProviderMethodParameterRef.PossibleValues, ProviderMethodParameterRef.IsRequired, ProviderMethodParameterRef.AllowTagText, ProviderMethodParameterRef.PermittedTags, DateTimeRightNow, DateTimeRightNow)
            ' The Save method of this class writes only parameters whose IsNew is True and returns
            ' an empty Result for any other, so the flag is set before the Save call below.
            ServerExtensionMethodParameterRef.IsNew = True

            'Save the object
            ResultRef = ServerExtensionMethodParameterRef.Save()

            ' Success and failure are only logged here; the Result from Save is returned unchanged
            ' either way, so callers read its Status to learn the outcome.
            If ResultRef.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Server Extension Method Parameter {0} for Method {1}.", ProviderMethodParameterRef.Name, ServerExtensionMethodParameterRef.Name))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Server Extension Method Parameter {0} for Method {1}.", ProviderMethodParameterRef.Name, ServerExtensionMethodParameterRef.Name))
            End If
        Catch exp As Exception
            ' Any exception from construction or saving lands here, so the caller gets a Result
            ' rather than an exception. If Save threw, the ByRef argument already holds the
            ' constructed but unsaved object.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Server Extension Method Parameter.", exp.Message))

            'Create a failure result object
            ResultRef = New Result()
            ' Code 1 marks the exception path of Create. The other methods use 2 for success and 3
            ' for a SqlException, all with the same identifier string and the Generic category.
            ResultRef.SetResponse(ResponseStatus.Failure, _
                                  1, _
                                  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                  "Generic")
            ' AdvancedErrors receives the stack trace; the exception message appears only in the
            ' error log entry above.
            ResultRef.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Server Extension Method Parameter: {0}.", exp.StackTrace)
        End Try

        Return ResultRef

    End Function

''' <summary>
''' Retrieve a Server Extension Method Parameter from the Helm database.
''' </summary>
''' <param name="ExtensionGuid">The module GUID assigned to the Server Extension Method Parameter.</param>
''' <param name="Version">The version of the Server Extension Method Parameter.</param>
''' <param name="ServerId">The server that stores the Server Extension Method Parameter.</param>
''' <param name="ProviderMethodId">The Method ID of the Server Extension Method Parameter's parent Server Extension Method.</param>
''' <param name="ParameterId">The identifier of the Server Extension Method Parameter.</param>
''' <param name="ServerExtensionMethodParameterRef">A reference to a configurable object.</param>
''' <returns>A Result object.</returns>
''' <remarks>This method is responsible for returning instances of Server Extension Method Parameters.</remarks>
    Friend Overloads Shared Function GetParameter(ByVal ExtensionGuid As Guid, _
                                                  ByVal Version As String, _
                                                  ByVal ServerId As Integer, _
                                                  ByVal ProviderMethodId As Integer, _
                                                  ByVal ParameterId As Integer, _
                                                  ByRef ServerExtensionMethodParameterRef As ServerExtensionMethodParameter) As Result

        ' Created up front so every path has a Result to return; if the procedure returns a
        ' nonzero code, no response is set and the Result goes back as constructed.
        Dim ResultRef As New Result()
        Dim SqlConnectionRef As New SqlConnection()
        ' Handed to the Helm4DB wrapper to be filled with the result set; it stays Nothing if the
        ' call fails before assigning it, which the Finally block checks.
        Dim DataReaderRef As IDataReader = Nothing
        ' Left as Nothing when the stored row carries the sentinel text instead of a pattern.
        Dim RegexRef As Regex = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetParameter", "Attempting to retrieve a Server Extension Method Parameter from the database.")

        ' The connection string comes from the shared HelmData instance. Assigning it outside the
        ' Try means only Open and the steps after it fall under the SqlException handler.
        SqlConnectionRef.ConnectionString = HelmData.GetInstance.GetConnStr
        Try
            SqlConnectionRef.Open()

            ' The GUID is upper-cased only for the log text; the Guid value itself is what the
            ' procedure receives.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetParameter", String.Format("Executing stored procedure ServerExtensionMethodParameterGet with parameters (@ExtensionGuid: {0}, @Version: {1}, @ServerId: {2}, @ProviderMethodId: {3}, @ParameterId: {4}).", ExtensionGuid.ToString.ToUpper, Version, ServerId, ProviderMethodId, ParameterId))

            ' All five key values are passed so that the procedure can locate a single parameter
            ' row.
            Dim IntegerResult As Integer = Helm4DB.ServerExtensionMethodParameterGet(SqlConnectionRef, _
                                                                                     ExtensionGuid, _
                                                                                     Version, _
                                                                                     ServerId, _
                                                                                     ProviderMethodId, _
                                                                                     ParameterId, _
                                                                                     DataReaderRef)
            ' Zero is taken as the procedure's success code; any other value skips reading and
            ' leaves the Result without a response.
            If IntegerResult = 0 Then
                ' Only the first row is read. When no row matches, the ByRef object keeps whatever
                ' the caller passed in and success is still reported, so callers need to check the
                ' object as well as the Status.
                If (DataReaderRef.Read()) Then
                    ' Any text other than the sentinel is compiled as a Regex, so an invalid
                    ' pattern raises ArgumentException. That is not a SqlException, so it leaves
                    ' the method after the Finally block runs.
                    Dim RegexString As String = CStr(DataReaderRef("RegularExpression"))
                    ' String.Compare with two arguments is case-sensitive, so only an exact match
                    ' of "!$%NULL%$!" means no pattern.
                    If (String.Compare(RegexString, "!$%NULL%$!") = 0) Then
                        RegexRef = Nothing
                    Else
                        RegexRef = New Regex(RegexString)
                    End If

                    ' Reader columns map in constructor order, with ParameterName and
                    ' ParameterType feeding the name and type arguments. The two dates are stored
                    ' as Int64 tick counts and rebuilt as UTC DateTimes; for example, 864000000000
                    ' ticks is exactly one day after DateTime.MinValue.
                    ServerExtensionMethodParameterRef = New ServerExtensionMethodParameter(CInt(DataReaderRef("ParameterId")), _
                                                                                           CInt(DataReaderRef("ProviderMethodId")), _
                                                                                           CType(DataReaderRef("ExtensionGuid"), Guid), _
                                                                                           CStr(DataReaderRef("Version")), _
                                                                                           CInt(DataReaderRef("ServerId")), _
                                                                                           CStr(DataReaderRef("ParameterName")), _
                                                                                           CStr(DataReaderRef("FriendlyName")), _
                                                                                           CStr(DataReaderRef("ParameterType")), _
                                                                                           CType(DataReaderRef("ReferenceGuid"), Guid), _
                                                                                           RegexRef, _
                                                                                           CInt(DataReaderRef("MinimumValue")), _
                                                                                           CInt(DataReaderRef("MaximumValue")), _
                                                                                           CStr(DataReaderRef("DefaultValue")), _
                                                                                           CStr(DataReaderRef("PossibleValues")), _
                                                                                           CBool(DataReaderRef("IsRequired")), _
                                                                                           CBool(DataReaderRef("AllowTagText")), _
                                                                                           CStr(DataReaderRef("PermittedTags")), _
                                                                                           New DateTime(CLng(DataReaderRef("CreationDate")), DateTimeKind.Utc), _
                                                                                           New DateTime(CLng(DataReaderRef("LastModifiedDate")), DateTimeKind.Utc))

                    ' Closed only inside the row branch; when no row was read, the reader is still
                    ' released by the Dispose call in Finally.
                    DataReaderRef.Close()
                End If
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetParameter", "The stored procedure ServerExtensionMethodParameterGet executed successfully.")
                ' Code 2 with the procedure name as detail marks a successful call, and it is set
                ' whether or not a row was found.
                ResultRef.SetResponse(ResponseStatus.Success, _
                                      2, _
                                      "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                      "Generic", _
                                      "storedprocedurename=ServerExtensionMethodParameterGet")
            End If
        Catch exp As SqlException
            ' Only SqlException is handled here. The Result gets failure code 3, and each SqlError
            ' in the collection is logged with its procedure, number and message.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetParameter", "The stored procedure ServerExtensionMethodParameterGet failed with the following exceptions...")
            ResultRef.SetResponse(ResponseStatus.Failure, _
                      3, _
                      "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                      "Generic", _
                      "storedprocedurename=ServerExtensionMethodParameterGet")
            For Each SqlError As SqlError In exp.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetParameter", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlError.Procedure, SqlError.Number, SqlError.Message))
            Next

            ' The individual SQL error messages reach only the log; the Result carries the stack
            ' trace.
            ResultRef.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Server Extension Method Parameter: {0}", exp.StackTrace)
        Finally
            ' Runs on every path, including exceptions not caught above, so the reader is released
            ' even when mapping a row throws.
            If DataReaderRef IsNot Nothing Then
                DataReaderRef.Dispose()
            End If
            ' Close and Dispose run only when the connection reached the Open state; if Open
            ' itself threw, neither call is made.
            If SqlConnectionRef.State = ConnectionState.Open Then
                SqlConnectionRef.Close()
                SqlConnectionRef.Dispose()
            End If
        End Try

        Return ResultRef

    End Function

''' <summary>
''' Get a collection of parameters.
''' </summary>
''' <param name="ExtensionGuid">the module GUID associated with the Server Extension Method Parameter.</param>
''' <param name="Version">The version of the parameter.</param>
''' <param name="ServerId">The server running the Server Extension Method Parameter.</param>
''' <param name="ProviderMethodId">The method identifier of the parent Server Extension Method.</param>
''' <param name="ServerExtensionMethodParametersRef">A reference to a configurable object collection.</param>
''' <returns>A Result object.</returns>
''' <remarks>This method is responsible for returning a list of Server Extension Method Parameters.</remarks>
    Friend Overloads Shared Function GetParameters(ByVal ExtensionGuid As Guid, _
                                                   ByVal Version As String, _
                                                   ByVal ServerId As Integer, _
                                                   ByVal ProviderMethodId As Integer, _
                                                   ByRef ServerExtensionMethodParametersRef As ServerExtensionMethodParameterCollection) As Result

        Dim ResultRef As New Result()
        Dim SqlConnectionRef As New SqlConnection()
        Dim DataReaderRef As IDataReader = Nothing
        ' Reassigned to a fresh instance for each row before being added, so the collection holds
        ' distinct objects rather than one shared reference.
        Dim SrvExtMethodParameterRef As ServerExtensionMethodParameter = Nothing
        Dim RegexRef As Regex = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetParameters", "Attempting to retrieve Server Extension Method Parameters from the database.")

        SqlConnectionRef.ConnectionString = HelmData.GetInstance.GetConnStr
        Try
            SqlConnectionRef.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetParameters", String.Format("Executing stored procedure ServerExtensionMethodParametersGet with parameters (@ExtensionGuid: {0}, @Version: {1}, @ServerId: {2}, @ProviderMethodId: {3}).", ExtensionGuid.ToString.ToUpper, Version, ServerId, ProviderMethodId))

            Dim IntegerResult As Integer = 0
            ' The zero initial value is overwritten by the wrapper's return, so only the
            ' procedure's own code decides whether rows are read.
            IntegerResult = Helm4DB.ServerExtensionMethodParametersGet(SqlConnectionRef, _
                                                         ExtensionGuid, _
                                                         Version, _
                                                         ServerId, _
                                                         ProviderMethodId, _
                                                         DataReaderRef)
            If IntegerResult = 0 Then
                ' Each returned row becomes one parameter. Zero rows leave the collection as it
                ' was and still report success.
                Do While (DataReaderRef.Read)
                    Dim RegexString As String = CStr(DataReaderRef("RegularExpression"))
                    ' RegexRef is reset on every row, so a pattern compiled for an earlier row is
                    ' never carried over to a row holding the sentinel.
                    If (String.Compare(RegexString, "!$%NULL%$!") = 0) Then
                        RegexRef = Nothing
                    Else
                        RegexRef = New Regex(RegexString)
                    End If

                    ' This column mapping mirrors the one in GetParameter; a change to the
                    ' constructor or to the result set columns has to be made in both places.
                    SrvExtMethodParameterRef = New ServerExtensionMethodParameter(CInt(DataReaderRef("ParameterId")), _
                                                                                 CInt(DataReaderRef("ProviderMethodId")), _
                                                                                 CType(DataReaderRef("ExtensionGuid"), Guid), _
                                                                                 CStr(DataReaderRef("Version")), _
                                                                                 CInt(DataReaderRef("ServerId")), _
                                                                                 CStr(DataReaderRef("ParameterName")), _
                                                                                 CStr(DataReaderRef("FriendlyName")), _
                                                                                 CStr(DataReaderRef("ParameterType")), _
                                                                                 CType(DataReaderRef("ReferenceGuid"), Guid), _
                                                                                 RegexRef, _
                                                                                 CInt(DataReaderRef("MinimumValue")), _
                                                                                 CInt(DataReaderRef("MaximumValue")), _
                                                                                 CStr(DataReaderRef("DefaultValue")), _
                                                                                 CStr(DataReaderRef("PossibleValues")), _
                                                                                 CBool(DataReaderRef("IsRequired")), _
                                                                                 CBool(DataReaderRef("AllowTagText")), _
                                                                                 CStr(DataReaderRef("PermittedTags")), _
                                                                                 New DateTime(CLng(DataReaderRef("CreationDate")), DateTimeKind.Utc), _
                                                                                 New DateTime(CLng(DataReaderRef("LastModifiedDate")), DateTimeKind.Utc))

                    ' The collection is used here, not created, so the caller must pass an
                    ' existing instance; rows are appended to whatever it already holds.
                    ServerExtensionMethodParametersRef.Add(SrvExtMethodParameterRef)
                Loop
                ' If a row throws part-way through the loop, the rows already added stay in the
                ' caller's collection and the exception leaves the method before this Close.
                DataReaderRef.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetParameters", "The stored procedure ServerExtensionMethodParametersGet executed successfully.")
                ' Set only after every row has been read, so a success response means the whole
                ' result set was mapped.
                ResultRef.SetResponse(ResponseStatus.Success, _
                                      2, _
                                      "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                      "Generic", _
                                      "storedprocedurename=ServerExtensionMethodParametersGet")
            End If
        Catch exp As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetParameters", "The stored procedure ServerExtensionMethodParametersGet failed with the following exceptions...")
            ResultRef.SetResponse(ResponseStatus.Failure, _
                      3, _
                      "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                      "Generic", _
                      "storedprocedurename=ServerExtensionMethodParametersGet")
            For Each SqlError As SqlError In exp.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetParameters", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlError.Procedure, SqlError.Number, SqlError.Message))
            Next

            ResultRef.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Server Extension Method Parameters: {0}", exp.StackTrace)
        Finally
            If DataReaderRef IsNot Nothing Then
                DataReaderRef.Dispose()
            End If
            If SqlConnectionRef.State = ConnectionState.Open Then
                SqlConnectionRef.Close()
                SqlConnectionRef.Dispose()
            End If
        End Try

        Return ResultRef

    End Function

''' <summary>
''' Save a Server Extension Method Parameter.
''' </summary>
''' <param name="ServerExtensionMethodParameterRef">An parameter reference.</param>
''' <returns>A Result object.</returns>
''' <remarks>This method is responsible for adding Server Extension Method Parameters to the Helm database.</remarks>
    Friend Overloads Shared Function Save(ByRef ServerExtensionMethodParameterRef As ServerExtensionMethodParameter) As Result

        ' Returned as constructed, with no response set, when the parameter is not new; this
        ' method never updates an existing row.
        Dim ResultRef As New Result()
        Dim SqlConnectionRef As New SqlConnection()
        Dim ArgumentsBuilder As New StringBuilder

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Server Extension Method Parameter data to the database.")
        ' Only new parameters are written. The add procedure receives the five key values and the
        ' creation ticks; no descriptive field such as name, type or regex is passed to it.
        If ServerExtensionMethodParameterRef.IsNew Then
            Dim RowsAffected As Integer

            SqlConnectionRef.ConnectionString = HelmData.GetInstance.GetConnStr
            Try
                ' The argument text is used only for the debug log and mirrors the values passed
                ' to the procedure, with CreationDateUTC shown as ticks.
                ArgumentsBuilder.AppendFormat("(@ExtensionGuid: {0}, @Version: {1}, ", ServerExtensionMethodParameterRef.ExtensionGuid.ToString(), ServerExtensionMethodParameterRef.Version)
                ArgumentsBuilder.AppendFormat("@ServerId: {0}, @ProviderMethodId: {1}, ", ServerExtensionMethodParameterRef.ServerId, ServerExtensionMethodParameterRef.ProviderMethodId)
                ArgumentsBuilder.AppendFormat("@ParameterId: {0}, @CreationDate: {1})", ServerExtensionMethodParameterRef.ParameterId, ServerExtensionMethodParameterRef.CreationDateUTC.Ticks)

                SqlConnectionRef.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure ServerExtensionMethodParameterAdd with parameters {0}.", ArgumentsBuilder.ToString))
                Dim IntegerResult As Integer = Helm4DB.ServerExtensionMethodParameterAdd(SqlConnectionRef, _
                                                                                         ServerExtensionMethodParameterRef.ExtensionGuid, _
                                                                                         ServerExtensionMethodParameterRef.Version, _
                                                                                         ServerExtensionMethodParameterRef.ServerId, _
                                                                                         ServerExtensionMethodParameterRef.ProviderMethodId, _
                                                                                         ServerExtensionMethodParameterRef.ParameterId, _
                                                                                         ServerExtensionMethodParameterRef.CreationDateUTC.Ticks, _
                                                                                         RowsAffected)
                ' Success depends only on the procedure returning zero.
                If IntegerResult = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ServerExtensionMethodParameterAdd executed successfully.")
                    ResultRef.SetResponse(ResponseStatus.Success, _
                                          2, _
                                          "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                          "Generic", _
                                          "storedprocedurename=ServerExtensionMethodParameterAdd")
                    ' The Result carries the parameter's Key so that callers can tell which record
                    ' was added.
                    ResultRef.SetString(ServerExtensionMethodParameterRef.Key)
                    ' Clearing IsNew makes a second Save return without adding the row again, and
                    ' clearing IsDirty marks the object as matching the database. Both flags stay
                    ' set if the procedure throws or returns nonzero, so a later Save will attempt
                    ' the add again.
                    ServerExtensionMethodParameterRef.IsNew = False
                    ServerExtensionMethodParameterRef.IsDirty = False
                End If
            Catch exp As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ServerExtensionMethodParameterAdd failed with the following exceptions...")
                ResultRef.SetResponse(ResponseStatus.Failure, _
                          3, _
                          "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                          "Generic", _
                          "storedprocedurename=ServerExtensionMethodParameterAdd")
                For Each SqlError As SqlError In exp.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlError.Procedure, SqlError.Number, SqlError.Message))
                Next

                ResultRef.AdvancedErrors = String.Format("An exception occurred while attempting to add a Server Extension Method Parameter: {0}", exp.StackTrace)
            Finally
                If SqlConnectionRef.State = ConnectionState.Open Then
                    SqlConnectionRef.Close()
                    SqlConnectionRef.Dispose()
                End If
            End Try
        End If

        Return ResultRef

    End Function

''' <summary>
''' This method deletes a Server Extension Method Parameter.
''' </summary>
''' <param name="ServerExtensionMethodParameterRef">A reference to a Server Extension Method Parameter object.</param>
''' <returns>A Result object.</returns>
''' <remarks>
''' This method is responsible for deleting Server Extension Method Parameters from the Helm database.
''' </remarks>
    Friend Overloads Shared Function Delete(ByRef ServerExtensionMethodParameterRef As ServerExtensionMethodParameter) As Result

        ' Unlike Save, Delete has no IsNew guard. It always calls the delete procedure with the
        ' object's key fields and leaves the object's flags unchanged.
        Dim ResultRef As Result = New Result()
        Dim SqlConnectionRef As New SqlConnection()
        Dim RowsAffected As Integer
        Dim ArgumentsBuilder As StringBuilder = New StringBuilder

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Server Extension Method Parameter from the database.")

        SqlConnectionRef.ConnectionString = HelmData.GetInstance.GetConnStr
        Try
            'Build up the string containing the arguments used to execute the stored procedure.
            ArgumentsBuilder.AppendFormat("(@ExtensionGuid: {0}, @Version: {1}, ", ServerExtensionMethodParameterRef.ExtensionGuid.ToString(), ServerExtensionMethodParameterRef.Version)
            ArgumentsBuilder.AppendFormat("@ServerId: {0}, @ProviderMethodId: {1}, ", ServerExtensionMethodParameterRef.ServerId, ServerExtensionMethodParameterRef.ProviderMethodId)
            ' The creation ticks are not part of the delete arguments; the five key values alone
            ' identify the row.
            ArgumentsBuilder.AppendFormat("@ParameterId: {0})", ServerExtensionMethodParameterRef.ParameterId)

            SqlConnectionRef.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure ServerExtensionMethodParameterDelete with parameters {0}.", ArgumentsBuilder.ToString))
            Dim IntegerResult As Integer = Helm4DB.ServerExtensionMethodParameterDelete(SqlConnectionRef, _
                                                                                        ServerExtensionMethodParameterRef.ExtensionGuid, _
                                                                                        ServerExtensionMethodParameterRef.Version, _
                                                                                        ServerExtensionMethodParameterRef.ServerId, _
                                                                                        ServerExtensionMethodParameterRef.ProviderMethodId, _
                                                                                        ServerExtensionMethodParameterRef.ParameterId, _
                                                                                        RowsAffected)
            ' Success is reported whenever the procedure returns zero, whatever value RowsAffected
            ' holds.
            If IntegerResult = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure ServerExtensionMethodParameterDelete executed successfully.")
                ResultRef.SetResponse(ResponseStatus.Success, _
                                      2, _
                                      "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                      "Generic", _
                                      "storedprocedurename=ServerExtensionMethodParameterDelete")
                ' The deleted parameter's Key goes into the Result's string field, just as Save
                ' does after an add.
                ResultRef.SetString(ServerExtensionMethodParameterRef.Key)
            End If
        Catch exp As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure ServerExtensionMethodParameterDelete failed with the following exceptions...")
            ResultRef.SetResponse(ResponseStatus.Failure, _
                      3, _
                      "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                      "Generic", _
                      "storedprocedurename=ServerExtensionMethodParameterDelete")
            For Each SqlError As SqlError In exp.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlError.Procedure, SqlError.Number, SqlError.Message))
            Next

            ResultRef.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Server Extension Method Parameter: {0}", exp.StackTrace)
        Finally
            If SqlConnectionRef.State = ConnectionState.Open Then
                SqlConnectionRef.Close()
                SqlConnectionRef.Dispose()
            End If
        End Try

        ' If the SqlException handler ran, the failure response is returned; if the procedure
        ' returned nonzero, the Result has no response set.
        Return ResultRef

    End Function

#End Region

End Class
