' Persists and loads DomainRegistrationProperty records through stored procedures wrapped by
' Helm4DB, with one shared engine instance handed out by GetInstance. Each database method opens
' its own SqlConnection from HelmData's connection string, calls one Helm4DB routine, and closes
' the connection in a Finally block. Within those methods a zero return code is the only route to
' a Success response, while a SqlException is logged error by error and turned into a Failure
' response carrying the stack trace. Dates travel to and from the database as DateTime tick counts
' and are rebuilt as UTC. Save picks insert or update from the object's IsNew and IsDirty flags,
' and Create builds a new object and hands it to that object's own Save.
Imports System.Text
Imports System.Data.SqlClient
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Data

Namespace DomainRegistration
     
''' <summary>
''' Keeps no per-call state; every method works only on locals, so the one instance from GetInstance
''' can serve all callers.
''' </summary>
Public Class DomainRegistrationPropertyEngine

    ''' <summary>
    ''' Created on the first GetInstance call and reused after that.
    ''' </summary>
    Private Shared _engine As DomainRegistrationPropertyEngine

    Private Const CLASS_NAME As String = "DomainRegistrationPropertyEngine"

    ''' <summary>
    ''' Builds the instance on the first call and returns that same instance on every later call.
    ''' </summary>
    Friend Shared Function GetInstance() As DomainRegistrationPropertyEngine

        If _engine Is Nothing Then
            _engine = New DomainRegistrationPropertyEngine()
        End If

        Return _engine

    End Function

    ''' <summary>
    ''' Friend, so code outside this assembly cannot construct the engine; inside the assembly
    ''' GetInstance is the shared route.
    ''' </summary>
    Friend Sub New()

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")

    End Sub

    ''' <summary>
    ''' Writes the object with one of two procedures chosen from its flags. IsNew inserts; otherwise
    ''' IsDirty updates; an object that is neither gets back a fresh Result with no database call.
    ''' On success both flags are cleared on the caller's object, so a second Save without changes
    ''' does nothing. A nonzero return code sets no response, which leaves the Result as its
    ''' constructor made it and the flags untouched.
    ''' </summary>
    Friend Function Save(ByRef DomainRegistrationPropertyRef As DomainRegistrationProperty) As Result

        Dim ReturnCode As Integer
        Dim AppId As Integer
        Dim Result As New Result()
        Dim ResponseCode As Integer
        Dim er As SqlError
        Dim ex As SqlException
        Dim cn As New SqlConnection()
        ' Gathers parameter values only for the debug log; it is never passed to the database.
        Dim args As New StringBuilder()

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save DomainRegistrationProperty data to the database.")

        If (DomainRegistrationPropertyRef.IsNew) Then

            ' Set the connection string.
            cn.ConnectionString = HelmData.GetInstance.GetConnStr()

            ' Only SqlException is caught below; any other exception leaves Save once the Finally
            ' block has run.
            Try

                args.AppendFormat("(@DomainRegistrationId: {0}, @PropertyName {1} @PropertyValue {2} ", DomainRegistrationPropertyRef.DomainRegistrationId, DomainRegistrationPropertyRef.PropertyName, DomainRegistrationPropertyRef.PropertyValue)
                ' The creation date is logged as its tick count, the same Int64 form that is sent
                ' to the procedure.
                args.AppendFormat("CreationDate: {0})", DomainRegistrationPropertyRef.CreationDateUTC.Ticks)

                cn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure DomainRegistrationPropertyUpdate with parameters {0}.", args.ToString()))

                ' Inserts with CreationDateUTC.Ticks, where one second equals 10,000,000 ticks.
                ' The read methods rebuild dates from this count with DateTimeKind.Utc.
                ReturnCode = Helm4DB.DomainRegistrationPropertyAdd(cn, DomainRegistrationPropertyRef.DomainRegistrationId, DomainRegistrationPropertyRef.PropertyName, DomainRegistrationPropertyRef.PropertyValue, DomainRegistrationPropertyRef.CreationDateUTC.Ticks, ResponseCode)

                If ReturnCode = 0 Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure DomainRegistrationPropertyAdd executed successfully.")

                    Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DomainRegistrationPropertyAdd")
                    Result.SetInteger(AppId)
                    ' Clearing IsNew sends the next Save of this object to the update branch.
                    DomainRegistrationPropertyRef.IsNew = False
                    DomainRegistrationPropertyRef.IsDirty = False

                End If

            Catch ex

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure DomainRegistrationPropertyAdd failed with the following exceptions...")

                Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DomainRegistrationPropertyAdd")

                ' Logs every SqlError in the exception, since one SqlException can carry several
                ' server messages.
                For Each er In ex.Errors

                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", er.Procedure, er.Number, er.Message))

                Next

                ' AdvancedErrors carries only the stack trace; the per-error procedure, number and
                ' message go to the log alone.
                Result.AdvancedErrors = (String.Format("An exception occurred while attempting to add an DomainRegistrationProperty: {0}", ex.StackTrace))

            Finally

                ' Make sure the connection is closed and disposed.
                If (cn.State = ConnectionState.Open) Then
                    cn.Close()
                    cn.Dispose()
                End If

            End Try

        Else

            ' Reached only for objects already marked as stored; an unchanged object skips the
            ' database entirely.
            If (DomainRegistrationPropertyRef.IsDirty) Then

                ' Set the connection string.
                cn.ConnectionString = HelmData.GetInstance.GetConnStr()

                Try

                    cn.Open()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure DomainRegistrationPropertyUpdate with parameters {0}.", args.ToString()))

                    args.AppendFormat("@DomainRegistrationId: {0}, @PropertyName {1}, @PropertyValue {2} ", DomainRegistrationPropertyRef.DomainRegistrationId, DomainRegistrationPropertyRef.PropertyName, DomainRegistrationPropertyRef.PropertyValue)

                    ' The row is found by DomainRegistrationId and OriginalPropertyName and given
                    ' the current PropertyName and value, so a rename is saved as an update of the
                    ' stored row. LastModifiedDateUTC is sent as ticks as it stands; this method
                    ' does not refresh it.
                    ReturnCode = Helm4DB.DomainRegistrationPropertyUpdate(cn, DomainRegistrationPropertyRef.DomainRegistrationId, DomainRegistrationPropertyRef.OriginalPropertyName, DomainRegistrationPropertyRef.PropertyName, DomainRegistrationPropertyRef.PropertyValue, DomainRegistrationPropertyRef.LastModifiedDateUTC.Ticks, ResponseCode)

                    If ReturnCode = 0 Then

                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure DomainRegistrationPropertyUpdate executed successfully.")

                        Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DomainRegistrationPropertyUpdate")
                        DomainRegistrationPropertyRef.IsNew = False
                        ' IsNew is already False on this branch; resetting IsDirty marks the
                        ' object as matching the database.
                        DomainRegistrationPropertyRef.IsDirty = False

                    End If

                Catch ex

                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure DomainRegistrationPropertyUpdate failed with the following exceptions...")

                    Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DomainRegistrationPropertyUpdate")

                    For Each er In ex.Errors

                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", er.Procedure, er.Number, er.Message))

                    Next

                    Result.AdvancedErrors = (String.Format("An exception occurred while attempting to update an DomainRegistrationProperty: {0}", ex.StackTrace))

                Finally

                    ' Make sure the connection is closed and disposed.
                    If (cn.State = ConnectionState.Open) Then
                        cn.Close()
                        cn.Dispose()
                    End If

                End Try

            End If

        End If

        Return Result

    End Function

    ''' <summary>
    ''' Builds a new property stamped with a single UtcNow value for both its creation and
    ''' last-modified dates. It assigns the object to the caller's reference before saving, so the
    ''' reference stays set even when the save fails. The Result returned is whatever the object's
    ''' own Save produced.
    ''' </summary>
    Friend Function Create(DomainRegistrationId As Integer, ByVal PropertyName As String, ByVal PropertyValue As String, ByRef DomainRegistrationPropertyRef As DomainRegistrationProperty) As Result

        Dim Result As Result = Nothing
        Dim Timestamp As DateTime

        Timestamp = DateTime.UtcNow

        Try

            DomainRegistrationPropertyRef = New DomainRegistrationProperty(DomainRegistrationId, PropertyName, PropertyValue, Timestamp, Timestamp)
            ' Marking the object new makes the insert branch of Save the one taken.
            DomainRegistrationPropertyRef.IsNew = True

            Result = DomainRegistrationPropertyRef.Save()

            ' Only the log message depends on the status; the Result is passed back unchanged
            ' either way.
            If Result.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Successfully created DomainRegistrationProperty '{0}'.", PropertyName))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to create DomainRegistrationProperty '{0}'.", PropertyName))
            End If

        Catch Ex As Exception

            ' Unlike the other methods, Create catches every exception type, including any thrown
            ' by the constructor or by Save, and reports it as a Failure with code 1.
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("The exception {0} occurred while attempting to create a DomainRegistrationProperty.", Ex.Message))

            Result = New Result()
            Result.SetResponse(ResponseStatus.Failure, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
            Result.AdvancedErrors = (String.Format("The following exception occurred while attempting to create a DomainRegistrationProperty: {0}.", Ex.StackTrace))

        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Removes one row through DomainRegistrationPropertyDelete and returns its Result. It leaves
    ''' the object's IsNew and IsDirty flags and the caller's reference unchanged, and a nonzero
    ''' return code sets no response.
    ''' </summary>
    Friend Function Delete(ByRef DomainRegistrationPropertyRef As DomainRegistrationProperty) As Result

        Dim ReturnCode As Integer
        Dim ResponseCode As Integer
        Dim Result As New Result()
        Dim er As SqlError
        Dim ex As SqlException
        Dim cn As New SqlConnection()

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete a DomainRegistrationProperty from the database.")

        ' Set the connection string.
        cn.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try

            cn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Executing stored procedure DomainRegistrationPropertyDelete with parameters (@PropertyName: {0} @DomainRegistrationId: {1}).", DomainRegistrationPropertyRef.OriginalPropertyName, DomainRegistrationPropertyRef.DomainRegistrationId))

            ' The delete is keyed on OriginalPropertyName, not the current PropertyName. Deleting
            ' a renamed but unsaved object targets the stored name.
            ReturnCode = Helm4DB.DomainRegistrationPropertyDelete(cn, DomainRegistrationPropertyRef.DomainRegistrationId, DomainRegistrationPropertyRef.OriginalPropertyName, ResponseCode)

            If ReturnCode = 0 Then

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure DomainRegistrationPropertyDelete executed successfully.")

                Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DomainRegistrationPropertyDelete")

            End If

        Catch ex

            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure DomainRegistrationPropertyDelete failed with the following exceptions...")

            Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DomainRegistrationPropertyDelete")

            For Each er In ex.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", er.Procedure, er.Number, er.Message))

            Next

            Result.AdvancedErrors = (String.Format("An exception occurred while attempting to delete an DomainRegistrationProperty: {0}", ex.StackTrace))

        Finally

            ' Make sure the connection is closed and disposed.
            If (cn.State = ConnectionState.Open) Then
                cn.Close()
                cn.Dispose()
            End If

        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Loads at most one property by DomainRegistrationId and name. If the procedure returns zero
    ''' but no row matches, the response is still Success and the caller's reference keeps its
    ''' earlier value, so callers have to check the reference rather than the status to detect a
    ''' missing property.
    ''' </summary>
    Friend Function GetDomainRegistrationProperty(ByVal DomainRegistrationId As Integer, ByVal PropertyName As String, ByRef DomainRegistrationPropertyRef As DomainRegistrationProperty) As Result

        Dim ReturnCode As Integer
        Dim Result As New Result()
        Dim er As SqlError
        Dim ex As SqlException
        Dim cn As New SqlConnection()
        Dim DomainRegistrationProperty As DomainRegistrationProperty
        Dim reader As IDataReader = Nothing
        Dim CreationDate As DateTime
        Dim LastModifiedDate As DateTime

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationProperty", "Attempting to retrieve DomainRegistration Property from the database.")

        ' Set the connection string.
        cn.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try

            cn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationProperty", String.Format("Executing stored procedure DomainRegistrationPropertyGet with parameters (ParameterName: {0} DomainRegistrationId: {1} ", PropertyName, DomainRegistrationId))

            ' The reader comes back through the ByRef argument and is disposed in Finally, even
            ' when no row is read.
            ReturnCode = Helm4DB.DomainRegistrationPropertyGet(cn, DomainRegistrationId, PropertyName, reader)

            If ReturnCode = 0 Then

                If reader.Read() Then

                    ' Columns are converted with CInt, CStr and CLng. A DBNull in any of them
                    ' throws InvalidCastException, which the SqlException handler does not catch,
                    ' so the exception leaves the method after Finally runs.
                    Dim Id As Integer = CInt(reader("DomainRegistrationId"))
                    Dim PropName As String = CStr(reader("PropertyName"))
                    Dim PropValue As String = CStr(reader("PropertyValue"))

                    ' The stored tick count alone does not record a kind, so Utc is set here to
                    ' match the UtcNow-based values that Save and Create write.
                    CreationDate = New DateTime(CLng(reader("CreationDate")), DateTimeKind.Utc)
                    LastModifiedDate = New DateTime(CLng(reader("LastModifiedDate")), DateTimeKind.Utc)

                    DomainRegistrationProperty = New DomainRegistrationProperty(Id, PropName, PropValue, CreationDate, LastModifiedDate)
                    ' The caller's reference is replaced only when a row was read.
                    DomainRegistrationPropertyRef = DomainRegistrationProperty

                    reader.Close()

                End If

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationProperty", "The stored procedure DomainRegistrationPropertyGet executed successfully.")
                Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DomainRegistrationPropertyGet")

            End If

        Catch ex

            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationProperty", "The stored procedure DomainRegistrationPropertyGet failed with the following exceptions...")

            Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DomainRegistrationPropertyGet")

            For Each er In ex.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationProperty", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", er.Procedure, er.Number, er.Message))

            Next

            Result.AdvancedErrors = (String.Format("An exception occurred while attempting to retrieve DomainRegistrationProperty (DomainRegistrationId: {0} : PropertyName {1} : {2}", DomainRegistrationId, PropertyName, ex.StackTrace))

        Finally

            ' The reader is disposed before the connection closes, because it reads over that
            ' connection.
            If (reader IsNot Nothing) Then
                reader.Dispose()
            End If

            ' Make sure the connection is closed and disposed.
            If (cn.State = ConnectionState.Open) Then
                cn.Close()
                cn.Dispose()
            End If

        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Appends every row returned for the registration to the caller's collection. The collection
    ''' must already exist and is not cleared first, so calling twice with the same collection
    ''' duplicates its entries. Zero rows still give Success and leave the collection unchanged.
    ''' </summary>
    Friend Function GetDomainRegistrationProperties(ByVal DomainRegistrationId As Integer, ByRef DomainRegistrationPropertiesRef As DomainRegistrationPropertyCollection) As Result

        Dim ReturnCode As Integer
        Dim Result As New Result()
        Dim er As SqlError
        Dim ex As SqlException
        Dim cn As New SqlConnection()
        Dim DomainRegistrationProperty As DomainRegistrationProperty
        Dim reader As IDataReader = Nothing
        Dim CreationDate As DateTime
        Dim LastModifiedDate As DateTime

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationProperties", "Attempting to retrieve Properties from the database.")

        ' Set the connection string.
        cn.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try

            cn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationProperties", String.Format("Executing stored procedure DomainRegistrationPropertiesGet with DomainRegistrationId {0}.", DomainRegistrationId))

            ReturnCode = Helm4DB.DomainRegistrationPropertiesGet(cn, DomainRegistrationId, reader)

            If ReturnCode = 0 Then

                ' Each row becomes a new object, added in the order the procedure returns the
                ' rows.
                Do While reader.Read()

                    Dim Id As Integer = CInt(reader("DomainRegistrationId"))
                    Dim PropName As String = CStr(reader("PropertyName"))
                    Dim PropValue As String = CStr(reader("PropertyValue"))

                    CreationDate = New DateTime(CLng(reader("CreationDate")), DateTimeKind.Utc)
                    LastModifiedDate = New DateTime(CLng(reader("LastModifiedDate")), DateTimeKind.Utc)

                    DomainRegistrationProperty = New DomainRegistrationProperty(Id, PropName, PropValue, CreationDate, LastModifiedDate)

                    DomainRegistrationPropertiesRef.Add(DomainRegistrationProperty)

                Loop

                ' Closed here on the normal path; if a row throws before this point, the Finally
                ' block still disposes the reader.
                reader.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationProperties", "The stored procedure DomainRegistrationPropertiesGet executed successfully.")
                Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DomainRegistrationPropertiesGet")

            End If

        Catch ex

            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationProperties", "The stored procedure DomainRegistrationPropertiesGet failed with the following exceptions...")

            Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DomainRegistrationPropertiesGet")

            For Each er In ex.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationProperties", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", er.Procedure, er.Number, er.Message))

            Next

            ' Unlike the single-property read, this message does not include the
            ' DomainRegistrationId, which appears only in the earlier debug log.
            Result.AdvancedErrors = (String.Format("An exception occurred while attempting to retrieve DomainRegistrationProperties: {0}", ex.StackTrace))

        Finally

            If (reader IsNot Nothing) Then
                reader.Dispose()
            End If

            ' Make sure the connection is closed and disposed.
            If (cn.State = ConnectionState.Open) Then
                cn.Close()
                cn.Dispose()
            End If

        End Try

        Return Result

    End Function

End Class

End Namespace
