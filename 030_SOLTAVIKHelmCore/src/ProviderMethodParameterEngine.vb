' Stores and loads provider method parameter records through Helm4DB stored-procedure wrappers. It
' exposes shared Create, GetParameter, GetParameters, Save and Delete calls that return a Result
' instead of throwing for SQL errors. Create builds a new ProviderMethodParameter and hands it to
' the object's own Save, while the engine's Save chooses an insert or an update from the object's
' IsNew and IsDirty flags. A missing regular expression or tag list is written as the text marker
' !$%NULL%$!, and the read methods turn that marker back into Nothing, so both sides must use the
' same literal. Dates are stored as DateTime ticks and rebuilt as UTC values, and each database
' call opens its own SqlConnection and closes it in a Finally block if it is still open.
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

''' <summary>
''' Holds no per-object state: every member is Shared, so callers use it without creating an
''' instance, and the only shared data is the constant class name passed to each Log call.
''' </summary>
Friend NotInheritable Class ProviderMethodParameterEngine

    Private Const ClassName As String = "ProviderMethodParameterEngine"

    ''' <summary>
    ''' Because this is a Shared constructor, it runs once before the first use of any member of the
    ''' class, not on every call, so this debug entry appears a single time per application domain.
    ''' </summary>
    Shared Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

    ''' <summary>
    ''' Builds a parameter with identity -1 and equal creation and last-modified times, stores it
    ''' through the object's Save method, and returns the object through ProviderMethodParameterRef
    ''' whatever the outcome. Unlike the other methods here, it catches every exception type, not
    ''' only SqlException. If the constructor throws, the ByRef argument keeps the value the caller
    ''' passed in, because the assignment happens only after construction finishes.
    ''' </summary>
    Friend Shared Function Create(ByVal ProviderMethodId As Integer, _
                                  ByVal ParameterName As String, _
                                  ByVal FriendlyName As String, _
                                  ByVal ParameterType As String, _
                                  ByVal ReferenceGuid As Guid, _
                                  ByVal RegularExpression As System.Text.RegularExpressions.Regex, _
                                  ByVal MinimumValue As Integer, _
                                  ByVal MaximumValue As Integer, _
                                  ByVal DefaultValue As String, _
                                  ByVal PossibleValues As String, _
                                  ByVal IsRequired As Boolean, _
                                  ByVal AllowTagText As Boolean, _
                                  ByVal PermittedTags As String, _
                                  ByRef ProviderMethodParameterRef As ProviderMethodParameter) As SOLTAVIK.Helm.Response.Result
        Dim result As SOLTAVIK.Helm.Response.Result = Nothing
        ' Read once so that both dates hold the same instant; two separate UtcNow reads could
        ' differ by a few ticks.
        Dim nowUtc As DateTime = DateTime.UtcNow

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Provider Method Parameter.")

        Try

            ProviderMethodParameterRef = New ProviderMethodParameter(-1, ProviderMethodId, ParameterName, FriendlyName, ParameterType, ReferenceGuid, RegularExpression, MinimumValue, MaximumValue, DefaultValue, PossibleValues, IsRequired, AllowTagText, PermittedTags, nowUtc, nowUtc)
            ' Calls the instance Save, not this engine's shared Save directly; on the
            ' non-exception path, the Result it returns is passed back unchanged.
            result = ProviderMethodParameterRef.Save()
            ' Only the log entry depends on the status; both branches return the Result from Save
            ' as it is.
            If result.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Provider Method Parameter (Identity: {0}, Name: {1}).", ProviderMethodParameterRef.ParameterId, ProviderMethodParameterRef.Name))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Provider Method Parameter {0}.", ParameterName))
            End If
        Catch ex As Exception
            Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Provider Method Parameter.", ex.Message))
            ' A new Result replaces anything Save produced, because result may still be Nothing if
            ' the constructor or Save threw.
            result = New Result()
            result.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            ' AdvancedErrors receives the stack trace, while the exception message goes only to
            ' the log entry above.
            result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Provider Method Parameter: {0}.", ex.StackTrace)
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Loads one parameter by identity and rebuilds it, turning the marker text back into Nothing
    ''' and the stored ticks back into UTC dates. When no row comes back, ProviderMethodParameterRef
    ''' keeps whatever the caller passed, yet the result is still marked Success, so callers must
    ''' check the reference as well as the status. Only SqlException is caught. Any other exception,
    ''' such as the Regex constructor rejecting a stored pattern, reaches the caller after the
    ''' Finally block runs.
    ''' </summary>
    Friend Shared Function GetParameter(ByVal ParameterId As Integer, _
                                        ByRef ProviderMethodParameterRef As ProviderMethodParameter) As SOLTAVIK.Helm.Response.Result

        Dim result As New Result()
        ' Created before the Try so that the Finally block can always inspect its State, even when
        ' Open fails.
        Dim connection As New SqlClient.SqlConnection()
        ' Stays Nothing unless Helm4DB fills it through the ByRef argument; the Finally block
        ' checks for Nothing before disposing it.
        Dim reader As IDataReader = Nothing
        Dim regularExpression As System.Text.RegularExpressions.Regex = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetParameter", "Attempting to retrieve a Provider Method Parameter from the database.")

        ' Set outside the Try, so an exception while getting or assigning the connection string is
        ' not turned into a failed Result; it leaves the method directly.
        connection.ConnectionString = Core.Data.HelmData.GetInstance().GetConnStr()

        Try

            Dim rows As Integer

            Dim regularExpressionString As String

            connection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetParameter", String.Format("Executing stored procedure ProviderMethodParameterGet with parameters (@ParameterId: {0}).", ParameterId))

            ' The reader comes back through the ByRef argument, and the returned integer is the
            ' only success signal this method checks.
            rows = Helm4DB.ProviderMethodParameterGet(connection, ParameterId, reader)

            ' Any nonzero value skips loading and leaves result without a response set, so it is
            ' neither Success nor Fail.
            If rows = 0 Then

                ' Read is called once, so only the first row is used even if the procedure returns
                ' more than one.
                If reader.Read() Then

                    ' Converts the Object column to String implicitly. The column is expected to
                    ' hold either a pattern or the marker; a DBNull here fails the conversion
                    ' instead of meaning no pattern.
                    regularExpressionString = reader.Item("RegularExpression")

                    ' String.Compare without options is case-sensitive and culture-aware, and 0
                    ' means the text is exactly the marker. Example: a parameter saved with
                    ' RegularExpression Nothing is stored as !$%NULL%$! and comes back here as
                    ' Nothing.
                    If String.Compare(regularExpressionString, "!$%NULL%$!") = 0 Then
                        regularExpression = Nothing
                    Else
                        ' Only the pattern text is stored, so the rebuilt Regex has default
                        ' options. An invalid stored pattern throws here, and that exception is
                        ' not handled by the SqlException catch.
                        regularExpression = New System.Text.RegularExpressions.Regex(regularExpressionString)
                    End If

                    ' ReferenceGuid is the only column tested for DBNull, which it maps to
                    ' Guid.Empty; the other columns are converted implicitly from Object to the
                    ' constructor's parameter types. PermittedTags uses the same marker test as
                    ' the pattern. The date columns hold ticks, so a stored 0 would rebuild as
                    ' DateTime.MinValue marked UTC.
                    ProviderMethodParameterRef = New ProviderMethodParameter(reader.Item("ParameterId"), _
                                                                             reader.Item("ProviderMethodId"), _
                                                                             reader.Item("ParameterName"), _
                                                                             reader.Item("FriendlyName"), _
                                                                             reader.Item("ParameterType"), _
                                                                             If(reader.Item("ReferenceGuid") Is DBNull.Value, Guid.Empty, reader.Item("ReferenceGuid")), _
                                                                             regularExpression, _
                                                                             reader.Item("MinimumValue"), _
                                                                             reader.Item("MaximumValue"), _
                                                                             reader.Item("DefaultValue"), _
                                                                             reader.Item("PossibleValues"), _
                                                                             reader.Item("IsRequired"), _
                                                                             reader.Item("AllowTagText"), _
                                                                             If(String.Compare(CStr(reader.Item("PermittedTags")), "!$%NULL%$!") = 0, Nothing, reader.Item("PermittedTags")), _
                                                                             New DateTime(reader.Item("CreationDate"), DateTimeKind.Utc), _
                                                                             New DateTime(reader.Item("LastModifiedDate"), DateTimeKind.Utc))

                    ' Closed only after a row was read; when no row exists, the Dispose call in
                    ' the Finally block releases the reader.
                    reader.Close()
                End If

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetParameter", "The stored procedure ProviderMethodParameterGet executed successfully.")

                ' Success is set whether or not a row was found, as long as the procedure returned
                ' 0.
                result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ProviderMethodParameterGet")
            End If
        Catch ex As SqlClient.SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetParameter", "The stored procedure ProviderMethodParameterGet failed with the following exceptions...")
            result.SetResponse(ResponseStatus.Fail, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ProviderMethodParameterGet")
            ' One SqlException can carry several SqlError entries, and each is logged with its
            ' procedure name, number and message.
            For Each sqlError As SqlClient.SqlError In ex.Errors
                Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "GetParameter", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next
            ' Includes the requested identity along with the stack trace, so the failed lookup can
            ' be identified from the Result alone.
            result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Provider Method Parameter (Parameter Id: {0}): {1}", ParameterId, ex.StackTrace)
        Finally
            ' The reader is disposed before the connection is closed, so it never outlives the
            ' connection it reads from.
            If reader IsNot Nothing Then
                reader.Dispose()
            End If
            ' Close and Dispose run only when the connection reached the Open state; a connection
            ' that never opened is left as it is.
            If connection.[State] = ConnectionState.Open Then
                connection.Close()
                connection.Dispose()
            End If
        End Try
        Return result
    End Function


    ''' <summary>
    ''' Loads every parameter of one provider method, builds each row with the same conversions
    ''' GetParameter uses, and appends each one to ProviderMethodParametersRef. The caller must pass
    ''' a collection that already exists, because the method adds to it and never assigns it. If
    ''' Nothing is passed, the first row raises an exception that is not caught here. New rows go
    ''' after any items the collection already holds, and with no rows the collection is unchanged
    ''' while the result is still Success.
    ''' </summary>
    Friend Shared Function GetParameters(ByVal ProviderMethodId As Integer, _
                                         ByRef ProviderMethodParametersRef As ProviderMethodParameterCollection) As SOLTAVIK.Helm.Response.Result

        Dim result As New Result()
        Dim connection As New SqlClient.SqlConnection()
        Dim reader As IDataReader = Nothing
        Dim regularExpression As System.Text.RegularExpressions.Regex = Nothing
        ' Reused across loop passes, but each pass assigns a new object before adding it, so no
        ' two entries in the collection share an instance.
        Dim parameter As ProviderMethodParameter = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetParameters", "Attempting to retrieve Provider Method Parameters from the database.")

        ' As in GetParameter, this sits outside the Try, so a failure here is not reported through
        ' the Result.
        connection.ConnectionString = Core.Data.HelmData.GetInstance().GetConnStr()

        Try

            Dim rows As Integer

            Dim regularExpressionString As String

            connection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetParameters", String.Format("Executing stored procedure ProviderMethodParametersGet with parameters (@ProviderMethodId: {0}).", ProviderMethodId))

            rows = Helm4DB.ProviderMethodParametersGet(connection, ProviderMethodId, reader)

            If rows = 0 Then

                ' Reads until the reader is exhausted. If a row fails conversion partway through,
                ' the rows already added stay in the caller's collection while the exception
                ' propagates.
                While reader.Read()

                    regularExpressionString = reader.Item("RegularExpression")

                    ' Same marker test as GetParameter. regularExpression is reassigned on every
                    ' pass, so a row holding the marker never inherits the previous row's pattern.
                    If String.Compare(regularExpressionString, "!$%NULL%$!") = 0 Then
                        regularExpression = Nothing
                    Else
                        regularExpression = New System.Text.RegularExpressions.Regex(regularExpressionString)
                    End If

                    parameter = New ProviderMethodParameter(reader.Item("ParameterId"), _
                                                            reader.Item("ProviderMethodId"), _
                                                            reader.Item("ParameterName"), _
                                                            reader.Item("FriendlyName"), _
                                                            reader.Item("ParameterType"), _
                                                            If(reader.Item("ReferenceGuid") Is DBNull.Value, Guid.Empty, reader.Item("ReferenceGuid")), _
                                                            regularExpression, _
                                                            reader.Item("MinimumValue"), _
                                                            reader.Item("MaximumValue"), _
                                                            reader.Item("DefaultValue"), _
                                                            reader.Item("PossibleValues"), _
                                                            reader.Item("IsRequired"), _
                                                            reader.Item("AllowTagText"), _
                                                            If(String.Compare(CStr(reader.Item("PermittedTags")), "!$%NULL%$!") = 0, Nothing, reader.Item("PermittedTags")), _
                                                            New DateTime(reader.Item("CreationDate"), DateTimeKind.Utc), _
                                                            New DateTime(reader.Item("LastModifiedDate"), DateTimeKind.Utc))

                    ProviderMethodParametersRef.Add(parameter)

                End While

                ' Closed after the loop; the Finally block still disposes the reader when an
                ' exception ends the loop early.
                reader.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetParameters", "The stored procedure ProviderMethodParametersGet executed successfully.")

                ' Success here does not imply the collection grew, because an empty result set
                ' still reaches this line.
                result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ProviderMethodParametersGet")
            End If
        Catch ex As SqlClient.SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetParameters", "The stored procedure ProviderMethodParametersGet failed with the following exceptions...")
            result.SetResponse(ResponseStatus.Fail, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ProviderMethodParametersGet")
            For Each sqlError As SqlClient.SqlError In ex.Errors
                Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "GetParameters", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next
            result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Provider Method Parameters (ProviderMethodId: {0}): {1}", ProviderMethodId, ex.StackTrace)
        Finally
            If reader IsNot Nothing Then
                reader.Dispose()
            End If
            If connection.[State] = ConnectionState.Open Then
                connection.Close()
                connection.Dispose()
            End If
        End Try
        Return result
    End Function


    ''' <summary>
    ''' Writes the object to the database using ProviderMethodParameterAdd when IsNew is set and
    ''' ProviderMethodParameterUpdate when only IsDirty is set; IsNew takes precedence if both are
    ''' set. When neither flag is set, no connection is opened and the Result is returned without a
    ''' response. On insert, the Result carries the procedure's first output value; on update, it
    ''' carries the existing ParameterId. Neither branch writes an identity into the object.
    ''' </summary>
    Friend Shared Function [Save](ByRef ProviderMethodParameterRef As ProviderMethodParameter) As SOLTAVIK.Helm.Response.Result
        Dim result As New Result()
        Dim connection As New SqlClient.SqlConnection()
        Dim builder As New Text.StringBuilder()
        ' Both values start as the marker so that a missing value is sent as that text. The read
        ' methods compare against the same literal, so changing it only here would make stored
        ' absences come back as real values, or as a Regex built from the new marker.
        Dim regularExpression As String = "!$%NULL%$!"
        Dim permittedTags As String = "!$%NULL%$!"

        If ProviderMethodParameterRef.RegularExpression IsNot Nothing Then
            ' Regex.ToString returns only the pattern text, so any RegexOptions on the object are
            ' not stored.
            regularExpression = ProviderMethodParameterRef.RegularExpression.ToString()
        End If

        ' Tags are stored only when tag text is allowed and the list is not empty. Example:
        ' AllowTagText False with PermittedTags b,i sends the marker, so a later GetParameter
        ' returns PermittedTags as Nothing even though the saved object held b,i.
        If ProviderMethodParameterRef.AllowTagText AndAlso ProviderMethodParameterRef.PermittedTags IsNot Nothing AndAlso ProviderMethodParameterRef.PermittedTags.Length > 0 Then
            permittedTags = ProviderMethodParameterRef.PermittedTags
        End If

        If ProviderMethodParameterRef.IsNew Then

            ' The connection string is read only inside a branch that uses it, so saving an
            ' unchanged object touches neither HelmData nor a connection.
            connection.ConnectionString = Core.Data.HelmData.GetInstance().GetConnStr()

            Try

                Dim rows As Integer
                Dim outputParam0 As Integer
                Dim outputParam1 As Integer

                ' The builder only formats a readable copy of the arguments for the debug entry.
                ' The procedure receives its values directly below, so the two lists have to be
                ' kept in step by hand.
                builder.AppendFormat("(@ProviderMethodId: {0}, @ParameterName: {1}, ", ProviderMethodParameterRef.ProviderMethodId, ProviderMethodParameterRef.Name)
                builder.AppendFormat("@FriendlyName: {0}, @ParameterType: {1}, ", ProviderMethodParameterRef.GetFriendlyName(False), ProviderMethodParameterRef.Type)
                builder.AppendFormat("@ReferenceGuid: {0}, @RegularExpression: {1}, ", ProviderMethodParameterRef.ReferenceGuid.ToString().ToUpper(), regularExpression)
                builder.AppendFormat("@MinimumValue: {0}, @MaximumValue: {1}, ", ProviderMethodParameterRef.MinimumValue, ProviderMethodParameterRef.MaximumValue)
                builder.AppendFormat("@DefaultValue: {0}, @PossibleValues: {1}, ", ProviderMethodParameterRef.DefaultValue, ProviderMethodParameterRef.PossibleValues)
                builder.AppendFormat("@IsRequired: {0}, @AllowTagText: {1}, ", ProviderMethodParameterRef.IsRequired, ProviderMethodParameterRef.AllowTagText)
                ' The creation date is sent as ticks, which the read methods rebuild with
                ' DateTimeKind.Utc.
                builder.AppendFormat("@PermittedTags: {0}, @CreationDate: {1})", permittedTags, ProviderMethodParameterRef.CreationDateUTC.Ticks)

                connection.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure ProviderMethodParameterAdd with parameters {0}.", builder.ToString()))

                ' Only the creation date is passed on insert, with no last-modified value. Both
                ' output values are filled through ByRef arguments, but only outputParam0 is read
                ' afterwards.
                rows = Helm4DB.ProviderMethodParameterAdd(connection, ProviderMethodParameterRef.ProviderMethodId, _
                                                                      ProviderMethodParameterRef.Name, _
                                                                      ProviderMethodParameterRef.GetFriendlyName(False), _
                                                                      ProviderMethodParameterRef.Type, _
                                                                      ProviderMethodParameterRef.ReferenceGuid, _
                                                                      regularExpression, _
                                                                      ProviderMethodParameterRef.MinimumValue, _
                                                                      ProviderMethodParameterRef.MaximumValue, _
                                                                      ProviderMethodParameterRef.DefaultValue, _
                                                                      ProviderMethodParameterRef.PossibleValues, _
                                                                      ProviderMethodParameterRef.IsRequired, _
                                                                      ProviderMethodParameterRef.AllowTagText, _
                                                                      permittedTags, _
                                                                      ProviderMethodParameterRef.CreationDateUTC.Ticks, _
                                                                      outputParam0, _
                                                                      outputParam1)

                If rows = 0 Then
                    ' The flags are cleared only when the runtime type is exactly
                    ' ProviderMethodParameter. An instance of a derived type keeps IsNew and
                    ' IsDirty as they were, so saving it again repeats the same branch.
                    If ProviderMethodParameterRef.GetType() Is GetType(ProviderMethodParameter) Then
                        ProviderMethodParameterRef.IsNew = False
                        ProviderMethodParameterRef.IsDirty = False
                    End If

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ProviderMethodParameterAdd executed successfully.")

                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ProviderMethodParameterAdd")
                    ' Callers read the procedure's first output value from the Result, because
                    ' this branch does not update the object's ParameterId.
                    result.SetInteger(outputParam0)
                End If
            Catch ex As SqlClient.SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ProviderMethodParameterAdd failed with the following exceptions...")
                result.SetResponse(ResponseStatus.Fail, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ProviderMethodParameterAdd")
                For Each sqlError As SqlClient.SqlError In ex.Errors
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next
                ' This message identifies the parent provider method rather than a parameter
                ' identity.
                result.AdvancedErrors = String.Format("An exception occurred while attempting to create a Provider Method Parameter for Provider Method (Provider Method Id: {0}): {1}", ProviderMethodParameterRef.ProviderMethodId, ex.StackTrace)
            Finally
                If connection.[State] = ConnectionState.Open Then
                    connection.Close()
                    connection.Dispose()
                End If
            End Try

        ElseIf ProviderMethodParameterRef.IsDirty Then

            connection.ConnectionString = Core.Data.HelmData.GetInstance().GetConnStr()

            Try

                Dim rows As Integer
                Dim outputParam As Integer
                builder.AppendFormat("(@ParameterId: {0}, @FriendlyName: {1}, ", ProviderMethodParameterRef.ParameterId, ProviderMethodParameterRef.GetFriendlyName(False))
                builder.AppendFormat("@ParameterType: {0}, @ReferenceGuid: {1}, ", ProviderMethodParameterRef.Type, ProviderMethodParameterRef.ReferenceGuid)
                builder.AppendFormat("@RegularExpression: {0}, @MinimumValue: {1}, ", regularExpression, ProviderMethodParameterRef.MinimumValue)
                builder.AppendFormat("@MaximumValue: {0}, @DefaultValue: {1}, ", ProviderMethodParameterRef.MaximumValue, ProviderMethodParameterRef.DefaultValue)
                builder.AppendFormat("@PossibleValues: {0}, @IsRequired: {1}, ", ProviderMethodParameterRef.PossibleValues, ProviderMethodParameterRef.IsRequired)
                builder.AppendFormat("@AllowTagText: {0}, @PermittedTags: {1}, ", ProviderMethodParameterRef.AllowTagText, permittedTags)
                ' The last-modified date is taken from the object as it is; this method does not
                ' refresh it, so any new time must be set on LastModifiedDateUTC before saving.
                builder.AppendFormat("@LastModifiedDate: {0})", ProviderMethodParameterRef.LastModifiedDateUTC.Ticks)

                connection.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure ProviderMethodParameterUpdate with parameters {0}.", builder.ToString()))

                ' Only the identity and the editable fields are sent. ProviderMethodId, Name and
                ' CreationDateUTC are not passed to ProviderMethodParameterUpdate, so changes to
                ' them on an existing object are not written by this branch.
                rows = Helm4DB.ProviderMethodParameterUpdate(connection, ProviderMethodParameterRef.ParameterId, _
                                                                         ProviderMethodParameterRef.GetFriendlyName(False), _
                                                                         ProviderMethodParameterRef.Type, _
                                                                         ProviderMethodParameterRef.ReferenceGuid, _
                                                                         regularExpression, _
                                                                         ProviderMethodParameterRef.MinimumValue, _
                                                                         ProviderMethodParameterRef.MaximumValue, _
                                                                         ProviderMethodParameterRef.DefaultValue, _
                                                                         ProviderMethodParameterRef.PossibleValues, _
                                                                         ProviderMethodParameterRef.IsRequired, _
                                                                         ProviderMethodParameterRef.AllowTagText, _
                                                                         permittedTags, _
                                                                         ProviderMethodParameterRef.LastModifiedDateUTC.Ticks, _
                                                                         outputParam)

                If rows = 0 Then
                    ' Same exact-type test as the insert branch. After a successful update, a
                    ' base-type object reads as clean, so an immediate second Save makes no
                    ' database call.
                    If ProviderMethodParameterRef.GetType() Is GetType(ProviderMethodParameter) Then
                        ProviderMethodParameterRef.IsNew = False
                        ProviderMethodParameterRef.IsDirty = False
                    End If

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ProviderMethodParameterUpdate executed successfully.")

                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ProviderMethodParameterUpdate")
                    ' Reports the identity the object already had, since the update procedure's
                    ' output argument is not read.
                    result.SetInteger(ProviderMethodParameterRef.ParameterId)
                End If
            Catch ex As SqlClient.SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ProviderMethodParameterUpdate failed with the following exceptions...")
                result.SetResponse(ResponseStatus.Fail, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ProviderMethodParameterUpdate")
                For Each sqlError As SqlClient.SqlError In ex.Errors
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next
                result.AdvancedErrors = String.Format("An exception occurred while attempting to update a Provider Method Parameter: {0}", ex.StackTrace)
            Finally
                If connection.[State] = ConnectionState.Open Then
                    connection.Close()
                    connection.Dispose()
                End If
            End Try
        End If

        Return result
    End Function


    ''' <summary>
    ''' Removes the stored row for the object's ParameterId and, on success, reports that identity
    ''' in the Result. The object's IsNew and IsDirty flags are left untouched, and the ByRef
    ''' argument is never reassigned, so the caller's object keeps its field values after the row is
    ''' gone.
    ''' </summary>
    Friend Shared Function Delete(ByRef ProviderMethodParameterRef As ProviderMethodParameter) As SOLTAVIK.Helm.Response.Result
        Dim result As New Result()
        Dim connection As New SqlClient.SqlConnection()

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Provider Method Parameter from the database.")

        connection.ConnectionString = Core.Data.HelmData.GetInstance().GetConnStr()

        Try

            Dim rows As Integer
            Dim outputParam As Integer

            connection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure ProviderMethodParameterDelete with parameters (@ParameterId: {0}).", ProviderMethodParameterRef.ParameterId))

            ' Only the identity is sent; the output argument is filled through ByRef but not read.
            rows = Helm4DB.ProviderMethodParameterDelete(connection, ProviderMethodParameterRef.ParameterId, outputParam)

            ' As in the other methods, a nonzero return leaves result without a response, so
            ' neither Success nor Fail is set.
            If rows = 0 Then

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure ProviderMethodParameterDelete executed successfully.")

                result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ProviderMethodParameterDelete")
                result.SetInteger(ProviderMethodParameterRef.ParameterId)
            End If
        Catch ex As SqlClient.SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure ProviderMethodParameterDelete failed with the following exceptions...")
            result.SetResponse(ResponseStatus.Fail, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ProviderMethodParameterDelete")
            For Each sqlError As SqlClient.SqlError In ex.Errors
                Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next
            result.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Provider Method Parameter: {0}", ex.StackTrace)
        Finally
            ' This path has no reader, so only the connection needs to be released, and only when
            ' it reached the Open state.
            If connection.[State] = ConnectionState.Open Then
                connection.Close()
                connection.Dispose()
            End If
        End Try

        Return result
    End Function
End Class
