' Moves service properties between ServiceProperty objects and the database, using one Helm4DB
' stored procedure per operation. Each method opens its own SqlConnection from HelmData's
' connection string and calls one procedure. A return code of 0 counts as success, and the
' connection is closed in a Finally block. The readers rebuild ServiceProperty objects from reader
' rows, turning the marker '!$%NULL%$!' back into Nothing and stored tick counts into UTC DateTime
' values; Save writes the same marker and ticks. Save picks ServicePropertyAdd or
' ServicePropertyUpdate from the object's IsNew and IsDirty flags, and Create builds a new object
' marked IsNew and asks it to save itself. Outcomes come back as Result objects with a status, a
' code and, on failure, a stack trace, except CheckPropertyExists, which returns a Boolean.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Text.RegularExpressions
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

Friend NotInheritable Class ServicePropertyEngine
    ''' <summary>
    ''' Passed as the class argument of every Log call in this type.
    ''' </summary>
    Private Const ClassName As String = "ServicePropertyEngine"

    ''' <summary>
    ''' Runs once, before the first use of any shared member, and only logs; the class keeps no
    ''' state besides the ClassName constant.
    ''' </summary>
    Shared Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

    ' INSERT Operation
    Friend Shared Function Create(ByVal PropertyName As String, ByVal ServiceId As Integer, ByVal FriendlyName As String, ByVal PropertyType As String, ByVal IsPublic As Boolean, ByVal RegularExpression As Regex, ByVal MinValue As Integer, ByVal MaxValue As Integer, ByVal SortOrder As Integer, ByVal PropertyValue As String, ByVal PossibleValues As String, ByVal IsRequired As Boolean, ByVal AllowTagText As Boolean, ByVal PermittedTags As String, ByRef ServicePropertyRef As ServiceProperty) As Result
        ' Starts as Nothing and is replaced either by the Result from Save or in the catch block.
        Dim opResult As Result = Nothing

        ' Holds what goes into the new object's value: the encrypted form for password types,
        ' otherwise the input unchanged.
        Dim storedPropertyValue As String = String.Empty

        ' One timestamp serves as both the creation date and the last-modified date, so a freshly
        ' created property has the two equal.
        Dim timestamp As DateTime = DateTime.UtcNow

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Service Property.")

        Try
            ' The third argument True makes the comparison ignore case, so 'Password' or
            ' 'PASSWORD' also trigger encryption, while 'passwords' or ' password' do not.
            If String.Compare(PropertyType, "password", True) = 0 Then
                storedPropertyValue = CoreEngine.SymmetricEncryptionLib.Encrypt(PropertyValue)
            Else
                storedPropertyValue = PropertyValue
            End If

            ServicePropertyRef = New ServiceProperty(PropertyName, ServiceId, FriendlyName, PropertyType, IsPublic, RegularExpression, MinValue, MaxValue, SortOrder, storedPropertyValue, PossibleValues, IsRequired, AllowTagText, PermittedTags, timestamp, timestamp)
            ' IsNew is set after construction and before Save; the engine's Save below uses this
            ' flag to choose ServicePropertyAdd over ServicePropertyUpdate.
            ServicePropertyRef.IsNew = True
            opResult = ServicePropertyRef.Save()

            ' Only a Success status is logged as created; any other status passes back to the
            ' caller unchanged, with ServicePropertyRef still pointing at the unsaved object.
            If opResult.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Service Property (Name: {0}, @ServiceId: {1}).", ServicePropertyRef.Name, ServicePropertyRef.ServiceId))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Service Property (Name: {0}, @ServiceId: {1}).", PropertyName, ServiceId))
            End If
        Catch e As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Service Property.", e.Message))
            ' Any exception lands here, including one from encryption or construction, and a new
            ' Result replaces whatever Save returned; ServicePropertyRef may already hold the
            ' constructed object, or may be unchanged if construction failed.
            opResult = New Result()
            opResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            ' The message is only logged, while AdvancedErrors receives the stack trace.
            opResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Service Property: {0}.", e.StackTrace)
        End Try

        Return opResult
    End Function

    ''' <summary>
    ''' Appends one ServiceProperty per row returned by ServicePropertiesGet to the caller's
    ''' collection. The collection is not cleared first, so calling twice with the same collection
    ''' duplicates entries. It must already exist, because Add is called on it directly.
    ''' </summary>
    Friend Shared Function GetProperties(ByVal ServiceId As Integer, ByRef ServicePropertiesRef As ServicePropertyCollection) As Result
        Dim opResult As New Result()

        Dim connect As New SqlConnection()
        Dim reader As IDataReader = Nothing
        ' Assigned afresh for each row, so a row holding the marker never inherits the previous
        ' row's pattern.
        Dim propertyRegex As Regex = Nothing

        Dim spResult As Integer
        Dim propertyRef As ServiceProperty = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperties", "Attempting to retrieve Service Properties from the database.")

        ' The connection string is read before the Try, so a failure to obtain it propagates to
        ' the caller instead of becoming a failure Result.
        connect.ConnectionString = HelmData.GetInstance().GetConnStr()

        Try
            connect.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperties", String.Format("Executing stored procedure ServicePropertiesGet with parameters (@ServiceId: {0}).", ServiceId))
            ' The procedure fills reader through its ByRef argument and returns a status code;
            ' only 0 leads to reading rows.
            spResult = Helm4DB.ServicePropertiesGet(connect, ServiceId, reader)

            ' On any nonzero code nothing is read and no response is set, so the caller gets the
            ' Result as its constructor left it.
            If spResult = 0 Then
                Do While reader.Read()
                    ' The text '!$%NULL%$!' is what Save writes when a property has no pattern. An
                    ' exact, case-sensitive match yields Nothing; any other text is compiled as a
                    ' Regex, which throws for an invalid pattern.
                    If String.Compare(CType(reader.Item("RegularExpression"), String), "!$%NULL%$!") = 0 Then
                        propertyRegex = Nothing
                    Else
                        propertyRegex = New Regex(CType(reader.Item("RegularExpression"), String))
                    End If

                    ' Columns are cast directly, so a database NULL in any cast column throws
                    ' rather than becoming Nothing. PermittedTags uses the same marker as
                    ' RegularExpression. Dates are stored as tick counts: for example, 10,000,000
                    ' ticks becomes one second after DateTime.MinValue, tagged as UTC.
                    propertyRef = New ServiceProperty(CType(reader.Item("PropertyName"), String), CType(reader.Item("ServiceId"), Integer), CType(reader.Item("FriendlyName"), String), CType(reader.Item("PropertyType"), String), CType(reader.Item("IsPublic"), Boolean), propertyRegex, CType(reader.Item("MinValue"), Integer), CType(reader.Item("MaxValue"), Integer), CType(reader.Item("SortOrder"), Integer), CType(reader.Item("PropertyValue"), String), CType(reader.Item("PossibleValues"), String), CType(reader.Item("IsRequired"), Boolean), CType(reader.Item("AllowTagText"), Boolean), If(String.Compare(CType(reader.Item("PermittedTags"), String), "!$%NULL%$!") = 0, Nothing, CType(reader.Item("PermittedTags"), String)), New DateTime(CLng(reader.Item("CreationDate")), DateTimeKind.Utc), New DateTime(CLng(reader.Item("LastModifiedDate")), DateTimeKind.Utc))

                    ' Each row is added as soon as it is built, so a cast or Regex error part way
                    ' through leaves the earlier rows in the collection.
                    ServicePropertiesRef.Add(propertyRef)
                Loop

                ' Closed after the last row; the Finally block still disposes the reader on every
                ' path that assigned it.
                reader.Close()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperties", "The stored procedure ServicePropertiesGet executed successfully.")
                ' An empty result set also reaches this line, so Success with no rows added means
                ' the procedure returned no properties for this service.
                opResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServicePropertiesGet")
            End If
        Catch e As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperties", "The stored procedure ServicePropertiesGet failed with the following exceptions...")
            ' Any SqlException, whether from opening the connection or from the procedure, becomes
            ' a Failure with code 3 and the stack trace in AdvancedErrors. Other exception types
            ' are not caught here.
            opResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServicePropertiesGet")

            For Each sqlErr As SqlError In e.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperties", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
            Next

            opResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Service Properties: {0}", e.StackTrace)
        Finally
            ' reader stays Nothing if the procedure never assigned it, hence the check.
            If Not (reader Is Nothing) Then
                reader.Dispose()
            End If

            ' The connection is closed and disposed only when it is open.
            If connect.State = ConnectionState.Open Then
                connect.Close()
                connect.Dispose()
            End If
        End Try

        Return opResult
    End Function

    ' SELECT1 Operation
    Friend Shared Function GetProperty(ByVal PropertyName As String, ByVal ServiceId As Integer, ByRef ServicePropertyRef As ServiceProperty) As Result
        ' Loads a single property into ServicePropertyRef by PropertyName and ServiceId, the same
        ' pair that identifies a property to the update and delete procedures.
        Dim opResult As New Result()

        Dim connect As New SqlConnection()
        Dim reader As IDataReader = Nothing
        Dim propertyRegex As Regex = Nothing

        Dim spResult As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", "Attempting to retrieve a Service Property from the database.")

        ' As in GetProperties, the connection string is fetched outside the Try.
        connect.ConnectionString = HelmData.GetInstance().GetConnStr()

        Try
            connect.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", String.Format("Executing stored procedure ServicePropertyGet with parameters (@PropertyName: {0}, @ServiceId: {1}).", PropertyName, ServiceId))
            spResult = Helm4DB.ServicePropertyGet(connect, PropertyName, ServiceId, reader)

            If spResult = 0 Then
                ' If no row matches, ServicePropertyRef keeps whatever the caller passed in and
                ' the status is still Success, so a missing property shows only as an unchanged
                ' reference.
                If reader.Read() Then
                    If String.Compare(CType(reader.Item("RegularExpression"), String), "!$%NULL%$!") = 0 Then
                        propertyRegex = Nothing
                    Else
                        propertyRegex = New Regex(CType(reader.Item("RegularExpression"), String))
                    End If

                    ' Built the same way as each row in GetProperties; only the first row is read,
                    ' even if the procedure returns more.
                    ServicePropertyRef = New ServiceProperty(CType(reader.Item("PropertyName"), String), CType(reader.Item("ServiceId"), Integer), CType(reader.Item("FriendlyName"), String), CType(reader.Item("PropertyType"), String), CType(reader.Item("IsPublic"), Boolean), propertyRegex, CType(reader.Item("MinValue"), Integer), CType(reader.Item("MaxValue"), Integer), CType(reader.Item("SortOrder"), Integer), CType(reader.Item("PropertyValue"), String), CType(reader.Item("PossibleValues"), String), CType(reader.Item("IsRequired"), Boolean), CType(reader.Item("AllowTagText"), Boolean), If(String.Compare(CType(reader.Item("PermittedTags"), String), "!$%NULL%$!") = 0, Nothing, CType(reader.Item("PermittedTags"), String)), New DateTime(CLng(reader.Item("CreationDate")), DateTimeKind.Utc), New DateTime(CLng(reader.Item("LastModifiedDate")), DateTimeKind.Utc))

                    ' Closed only when a row was read; otherwise the Finally block disposes the
                    ' open reader.
                    reader.Close()
                End If

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", "The stored procedure ServicePropertyGet executed successfully.")
                opResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServicePropertyGet")
            End If
        Catch e As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", "The stored procedure ServicePropertyGet failed with the following exceptions...")
            opResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServicePropertyGet")

            For Each sqlErr As SqlError In e.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
            Next

            opResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Service Property: {0}", e.StackTrace)
        Finally
            If Not (reader Is Nothing) Then
                reader.Dispose()
            End If

            If connect.State = ConnectionState.Open Then
                connect.Close()
                connect.Dispose()
            End If
        End Try

        Return opResult
    End Function

    ' SELECT2 Operation
    Friend Shared Function CheckPropertyExists(ByVal Name As String, ByVal Value As String) As Boolean
        ' Answers whether a property with this name holds this value. No ServiceId is passed to
        ' the procedure. SQL failures never reach the caller: they are logged, and the method
        ' returns the current value of found.
        Dim connect As New SqlConnection()

        Dim found As Boolean = False

        Dim spResult As Integer
        Dim matchingRows As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CheckPropertyExists", String.Format("Attempting to search the database for the Service Property {0} with Value {1}.", Name, Value))

        connect.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try
            connect.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CheckPropertyExists", String.Format("Executing stored procedure ServicePropertyExists with parameters (@Name: {0}, @Value: {1}).", Name, Value))
            ' found and matchingRows both go to the procedure, and the matchingRows it reports
            ' decides the check below.
            spResult = Helm4DB.ServicePropertyExists(connect, Name, Value, found, matchingRows)

            If spResult = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CheckPropertyExists", "The stored procedure ServicePropertyExists executed successfully.")

                ' Exactly one matching row sets found to True; with 0 or 2 rows this line leaves
                ' found as the procedure left it.
                If matchingRows = 1 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CheckPropertyExists", "A matching Service Property was found.")
                    found = True
                End If
            End If
        Catch e As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CheckPropertyExists", "The stored procedure ServicePropertyExists failed with the following exceptions...")

            For Each sqlErr As SqlError In e.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CheckPropertyExists", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
            Next
        Finally
            If connect.State = ConnectionState.Open Then
                connect.Close()
                connect.Dispose()
            End If
        End Try

        ' Returns False after a nonzero code or a SqlException unless found was already set.
        Return found
    End Function

    ' INSERT / UPDATE Operation
    Friend Shared Function Save(ByRef ServicePropertyRef As ServiceProperty) As Result
        ' Writes the object by insert when IsNew is set and by update when only IsDirty is set.
        ' When neither flag is set it does nothing: the database is not touched and the returned
        ' Result has no response set.
        Dim opResult As New Result()

        Dim connect As New SqlConnection()
        Dim spResult As Integer
        Dim rowsAffected As Integer

        Dim spParams As StringBuilder = New StringBuilder()

        ' Both start as the marker that GetProperty and GetProperties turn back into Nothing, so
        ' an absent pattern or tag list round-trips.
        Dim regExString As String = "!$%NULL%$!"
        Dim allowedTags As String = "!$%NULL%$!"

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Service Property data to the database.")

        ' A Regex is stored as its pattern text via ToString, and the readers recreate it with New
        ' Regex, so options set on the original object are not carried over.
        If Not ServicePropertyRef.RegularExpression Is Nothing Then
            regExString = ServicePropertyRef.RegularExpression.ToString()
        End If

        ' Tags are sent only when tag text is allowed and the list is non-empty. For example,
        ' AllowTagText False with PermittedTags 'b,i' still sends the marker, so those tags load
        ' back as Nothing.
        If Not ServicePropertyRef.AllowTagText OrElse ServicePropertyRef.PermittedTags Is Nothing OrElse ServicePropertyRef.PermittedTags.Length = 0 Then
        Else
            allowedTags = ServicePropertyRef.PermittedTags
        End If

        ' IsNew takes precedence, so a new object is inserted even when IsDirty is also set.
        If ServicePropertyRef.IsNew Then
            connect.ConnectionString = HelmData.GetInstance().GetConnStr()

            Try
                spParams.AppendFormat("(@PropertyName: {0}, @ServiceId: {1}, ", ServicePropertyRef.Name, ServicePropertyRef.ServiceId)
                spParams.AppendFormat("@FriendlyName: {0}, @PropertyType: {1}, ", ServicePropertyRef.FriendlyName(False), ServicePropertyRef.Type)
                spParams.AppendFormat("@IsPublic: {0}, @RegularExpression: {1}, ", ServicePropertyRef.IsPublic, regExString)
                spParams.AppendFormat("@MinimumValue: {0}, @MaximumValue: {1}, ", ServicePropertyRef.MinimumValue, ServicePropertyRef.MaximumValue)
                spParams.AppendFormat("@SortOrder: {0}", ServicePropertyRef.SortOrder)
                spParams.AppendFormat("@PossibleValues: {0}, @IsRequired: {1} ", ServicePropertyRef.PossibleValues, ServicePropertyRef.IsRequired)
                spParams.AppendFormat("@AllowTagText: {0}, @PermittedTags: {1} ", ServicePropertyRef.AllowTagText, allowedTags)
                ' spParams only feeds the debug log; the procedure receives each value as a
                ' separate argument.
                spParams.AppendFormat("@CreationDate: {0})", ServicePropertyRef.CreationDateUTC.Ticks)

                connect.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure ServicePropertyAdd with parameters {0}.", spParams.ToString()))
                ' ServicePropertyRef.FriendlyName(False) is the value sent as @FriendlyName, matching the
                ' log text built above.
                spResult = Helm4DB.ServicePropertyAdd(connect, ServicePropertyRef.Name, ServicePropertyRef.ServiceId, ServicePropertyRef.FriendlyName(False), ServicePropertyRef.Type, ServicePropertyRef.IsPublic, regExString, ServicePropertyRef.MinimumValue, ServicePropertyRef.MaximumValue, ServicePropertyRef.SortOrder, ServicePropertyRef.GetValue(), ServicePropertyRef.PossibleValues, ServicePropertyRef.IsRequired, ServicePropertyRef.AllowTagText, allowedTags, ServicePropertyRef.CreationDateUTC.Ticks, rowsAffected)

                ' The flags are cleared only on a zero return code. After a nonzero code the
                ' object stays new, a later Save repeats the insert, and no response is set on the
                ' Result.
                If spResult = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ServicePropertyAdd executed successfully.")
                    opResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServicePropertyAdd")
                    ' On success the Result carries the object's Key as its string.
                    opResult.SetString(ServicePropertyRef.Key)
                    ServicePropertyRef.IsNew = False
                    ServicePropertyRef.IsDirty = False
                End If
            Catch e As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ServicePropertyAdd failed with the following exceptions...")
                opResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServicePropertyAdd")

                For Each sqlErr As SqlError In e.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
                Next

                opResult.AdvancedErrors = String.Format("An exception occurred while attempting to add a Service Property: {0}", e.StackTrace)
            Finally
                If connect.State = ConnectionState.Open Then
                    connect.Close()
                    connect.Dispose()
                End If
            End Try
        Else
            ' A loaded object with IsDirty unset is skipped entirely.
            If ServicePropertyRef.IsDirty Then
                connect.ConnectionString = HelmData.GetInstance().GetConnStr()

                Try
                    spParams.AppendFormat("(@PropertyName: {0}, @ServiceId: {1}, ", ServicePropertyRef.Name, ServicePropertyRef.ServiceId)
                    spParams.AppendFormat("@FriendlyName: {0}, @PropertyType: {1}, ", ServicePropertyRef.FriendlyName(False), ServicePropertyRef.Type)
                    spParams.AppendFormat("@IsPublic: {0}, @RegularExpression: {1}, ", ServicePropertyRef.IsPublic, regExString)
                    spParams.AppendFormat("@MinimumValue: {0}, @MaximumValue: {1}, ", ServicePropertyRef.MinimumValue, ServicePropertyRef.MaximumValue)
                    spParams.AppendFormat("@SortOrder: {0}, ", ServicePropertyRef.SortOrder)
                    spParams.AppendFormat("@PossibleValues: {0}, @IsRequired: {1} ", ServicePropertyRef.PossibleValues, ServicePropertyRef.IsRequired)
                    spParams.AppendFormat("@AllowTagText: {0}, @PermittedTags: {1} ", ServicePropertyRef.AllowTagText, allowedTags)
                    ' LastModifiedDateUTC is sent as the object holds it; this method does not
                    ' refresh it, so the stored value is whatever was last set on the object.
                    spParams.AppendFormat("@LastModifiedDate: {0})", ServicePropertyRef.LastModifiedDateUTC.Ticks)

                    connect.Open()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure ServicePropertyUpdate with parameters {0}.", spParams.ToString()))
                    ' The stored value comes from GetValue, the same call the insert uses, so a
                    ' password stays in the form the object holds.
                    spResult = Helm4DB.ServicePropertyUpdate(connect, ServicePropertyRef.Name, ServicePropertyRef.ServiceId, ServicePropertyRef.FriendlyName(False), ServicePropertyRef.Type, ServicePropertyRef.IsPublic, regExString, ServicePropertyRef.MinimumValue, ServicePropertyRef.MaximumValue, ServicePropertyRef.SortOrder, ServicePropertyRef.GetValue(), ServicePropertyRef.PossibleValues, ServicePropertyRef.IsRequired, ServicePropertyRef.AllowTagText, allowedTags, ServicePropertyRef.LastModifiedDateUTC.Ticks, rowsAffected)

                    ' As with the insert, a nonzero code leaves IsDirty set and the Result without
                    ' a response.
                    If spResult = 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ServicePropertyUpdate executed successfully.")
                        opResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServicePropertyUpdate")
                        opResult.SetString(ServicePropertyRef.Key)
                        ServicePropertyRef.IsNew = False
                        ServicePropertyRef.IsDirty = False
                    End If
                Catch e As SqlException
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ServicePropertyUpdate failed with the following exceptions...")
                    opResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServicePropertyUpdate")

                    For Each sqlErr As SqlError In e.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
                    Next

                    opResult.AdvancedErrors = String.Format("An exception occurred while attempting to update a Service Property: {0}", e.StackTrace)
                Finally
                    If connect.State = ConnectionState.Open Then
                        connect.Close()
                        connect.Dispose()
                    End If
                End Try
            End If
        End If

        Return opResult
    End Function

    ' DELETE Operation
    Friend Shared Function Delete(ByRef ServicePropertyRef As ServiceProperty) As Result
        ' Deletes by the object's name and service id without altering the object, so its IsNew
        ' and IsDirty flags keep their values after the row is gone.
        Dim opResult As New Result()

        Dim connect As New SqlConnection()
        Dim spResult As Integer
        Dim rowsAffected As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Service Property from the database.")

        ' The connection string is fetched outside the Try, as in the other methods.
        connect.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try
            connect.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure ServicePropertyDelete with parameters (@PropertyName: {0}, @ServiceId: {1}).", ServicePropertyRef.Name, ServicePropertyRef.ServiceId))
            ' Only Name and ServiceId identify the row; every other field of the object is ignored
            ' here.
            spResult = Helm4DB.ServicePropertyDelete(connect, ServicePropertyRef.Name, ServicePropertyRef.ServiceId, rowsAffected)

            ' Success depends only on the return code, and rowsAffected is not examined, so a zero
            ' return that deleted no row also yields Success and the Key.
            If spResult = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure ServicePropertyDelete executed successfully.")
                opResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServicePropertyDelete")
                opResult.SetString(ServicePropertyRef.Key)
            End If
        Catch e As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure ServicePropertyDelete failed with the following exceptions...")
            ' The Failure mirrors the other methods: code 3, the procedure name, and the stack
            ' trace in AdvancedErrors.
            opResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServicePropertyDelete")

            For Each sqlErr As SqlError In e.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
            Next

            opResult.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Service Property: {0}", e.StackTrace)
        Finally
            If connect.State = ConnectionState.Open Then
                connect.Close()
                connect.Dispose()
            End If
        End Try

        Return opResult
    End Function
End Class
