' Persists name/value properties attached to a direct payment gateway, through one shared engine
' instance that callers obtain from GetInstance. Each data method opens its own SqlConnection from
' the HelmData connection string and calls one BillingDB stored-procedure wrapper. A return value
' of 0 counts as success, and the outcome goes back to the caller in a Result object rather than
' as a thrown exception. Each SqlException is caught, every SqlError in it is logged, and the
' stack trace goes into AdvancedErrors. Save picks insert or update from the object's IsNew and
' IsDirty flags and clears both after success, while the read methods rebuild dates from tick
' counts stored as Long.
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Helm.Response
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections
Imports System.Text

Namespace Billing
Public Class DirectPaymentGatewayPropertyEngine

  ''' <summary>
  ''' Holds the lazily created shared instance; it stays Nothing until the first GetInstance call
  ''' and is then reused for the life of the AppDomain.
  ''' </summary>
  Shared _engine As DirectPaymentGatewayPropertyEngine
  ''' <summary>
  ''' Passed to every Log call so messages can be attributed to this class.
  ''' </summary>
  Const CLASS_NAME As String = "DirectPaymentGatewayPropertyEngine"

  ''' <summary>
  ''' Private so that GetInstance is the only way to obtain an engine.
  ''' </summary>
  Private Sub New()
    Log.Debug(LOG_HEADER_NAME, CLASS_NAME, _
              "New", _
              "Creating a new object instance.")
  End Sub

  ''' <summary>
  ''' Creates the engine on the first call and returns that same object on every later call, so all
  ''' callers share one instance.
  ''' </summary>
  Public Shared Function GetInstance() As DirectPaymentGatewayPropertyEngine

    If _engine Is Nothing Then
      _engine = New DirectPaymentGatewayPropertyEngine
    End If

    Return _engine

  End Function

  ''' <summary>
  ''' Builds a new property stamped with the current UTC time as both creation and last-modified
  ''' date, marks it IsNew and asks the object to save itself. The new object is handed back through
  ''' DirectPaymentGatewayPropertyRef even when the save fails. Any exception becomes an error
  ''' Result instead of being rethrown.
  ''' </summary>
  Public Function Create(ByVal DirectPaymentGatewayId As Integer, ByVal PropertyName As String, ByVal Value As String, ByRef DirectPaymentGatewayPropertyRef As DirectPaymentGatewayProperty) As Result
    Dim result As Result = Nothing
    ' Read once so the creation and last-modified dates are identical.
    Dim createDate As Date = Date.UtcNow

    Try
      '//Create the DirectPaymentGatewayProperty.
      DirectPaymentGatewayPropertyRef = New DirectPaymentGatewayProperty(DirectPaymentGatewayId, PropertyName, _
                                           Value, _
                                           createDate, createDate)
      ' IsNew must be set before Save so the insert path is taken rather than the update path.
      DirectPaymentGatewayPropertyRef.IsNew = True

      '//Save the DirectPaymentGatewayProperty.
      result = DirectPaymentGatewayPropertyRef.Save()
      ' A Status of 0 is treated as success; both branches only log and leave the returned Result
      ' as Save produced it.
      If result.Status = 0 Then
        Log.Debug(LOG_HEADER_NAME, CLASS_NAME, _
                  "Create", _
                    String.Format("Successfully created PropertyName '{0}'.", PropertyName))
      Else
        Log.Debug(LOG_HEADER_NAME, CLASS_NAME, _
                  "Create", _
                    String.Format("Failed to create PropertyName '{0}'.", PropertyName))
      End If
    Catch ex As Exception
      ' Catches every exception type, so an exception from the constructor or from Save reaches
      ' the caller as an error Result.
      Log.Error(LOG_HEADER_NAME, CLASS_NAME, _
               "Create", _
      String.Format("The exception {0} occurred while attempting to create a DirectPaymentGatewayProperty.", ex.Message))
      result = New Result
      result.SetResponse(ResponseStatus.ERROR_RESPONSE, 1, _
                     "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                     "Generic")
      ' Only the stack trace is recorded here; the exception message goes to the log above.
      result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a DirectPaymentGatewayProperty: {0}.", ex.StackTrace)
    End Try

    Return result

  End Function

  ''' <summary>
  ''' Deletes the row identified by the pair of gateway id and property name; the object itself is
  ''' not modified. When the stored procedure returns anything other than 0 no response is set, so
  ''' the caller gets the Result as constructed.
  ''' </summary>
  Public Function Delete(ByRef DirectPaymentGatewayPropertyRef As DirectPaymentGatewayProperty) As Result
    Dim errCount As Integer
    Dim result As New Result
    ' Created before the Try so the Finally block can reach it on every path.
    Dim connection As New SqlConnection

    Log.Debug(LOG_HEADER_NAME, CLASS_NAME, _
              "Delete", _
              "Attempting to delete a DirectPaymentGatewayProperty from the database.")

    '//Get the connection string and assign it to the
    '//connection object.
    connection.ConnectionString = HelmData.GetInstance().GetConnStr

    Try
      connection.Open()
      Log.Debug(LOG_HEADER_NAME, CLASS_NAME, _
                "Delete", _
                String.Format("Executing stored procedure Billing_DirectPaymenGatewayDelete with parameters (@PropertyName: {0}).", _
                              DirectPaymentGatewayPropertyRef.PropertyName))

      ' Only DirectPaymentGatewayId and PropertyName are sent, so together they identify the row
      ' to delete.
      Dim returnValue As Integer = BillingDB.Billing_DirectPaymentGatewayPropertyDelete(connection, _
                                                                                        DirectPaymentGatewayPropertyRef.DirectPaymentGatewayId, _
                                                                                        DirectPaymentGatewayPropertyRef.PropertyName, _
                                                                                        errCount)

      '//Successful completion of stored proc.
      If returnValue = 0 Then
        Log.Debug(LOG_HEADER_NAME, CLASS_NAME, _
                  "Delete", _
                  "The stored procedure Billing_DirectPaymenGatewayDelete executed successfully.")

        ' Success records the stored procedure's name in the response.
        result.SetResponse(ResponseStatus.NO_ERROR_RESPONSE, _
                          2, _
                          "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                          "Generic", _
                          "storedprocedurename=Billing_DirectPaymenGatewayDelete")

      End If

    Catch errException As SqlException
      Log.Error(LOG_HEADER_NAME, CLASS_NAME, _
                "Delete", _
                "The stored procedure Billing_DirectPaymenGatewayDelete failed with the following exceptions...")

      result.SetResponse(ResponseStatus.ERROR_RESPONSE, _
                        3, _
                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                        "Generic", _
                        "storedprocedurename=Billing_DirectPaymenGatewayDelete")

      ' A single SqlException can carry several SqlError entries; each is logged separately with
      ' its procedure name and error number.
      For Each errEx As SqlError In errException.Errors
        Log.Error(LOG_HEADER_NAME, CLASS_NAME, _
                  "Delete", _
                  String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                errEx.Procedure, _
                                errEx.Number, errEx.Message))
      Next

      result.AdvancedErrors = String.Format("An exception occurred while attempting to delete an Order: {0}", errException.StackTrace)
    Finally
      ' Runs on success and after a caught SqlException; other exception types also pass through
      ' this block before propagating.
      If connection.State = ConnectionState.Open Then
        connection.Close()
        connection.Dispose()
      End If
    End Try

    Return result

  End Function

  '//Gets the DirectPaymentGatewayProperty from the data stores and hydrates
  '//a DirectPaymentGatewayProperty object with the data from those stores.
  Public Function GetDirectPaymentGatewayProperty(ByVal DirectPaymentGatewayId_param As Integer, ByVal PropertyName As String, ByRef DirectPaymentGatewayPropertyRef As DirectPaymentGatewayProperty) As Result
    ' Only the first returned row is used. If the procedure succeeds but returns no rows,
    ' DirectPaymentGatewayPropertyRef keeps whatever the caller passed in and the Result still
    ' reports success, so callers must check the reference as well as the status.
    Dim returnValue As Integer
    Dim result As New Result
    Dim connection As New SqlConnection
    Dim reader As IDataReader = Nothing
    Dim objDirectPaymentGatewayProperty As DirectPaymentGatewayProperty

    Log.Debug(LOG_HEADER_NAME, CLASS_NAME, _
              "GetDirectPaymentGatewayProperty", _
              "Attempting to retrieve Form Based Payment Gateways from the database.")

    '//Get the connection string and assign it to the
    '//connection object.
    connection.ConnectionString = HelmData.GetInstance().GetConnStr

    Try
      '//Open the connection.
      connection.Open()
      Log.Debug(LOG_HEADER_NAME, CLASS_NAME, _
                "GetDirectPaymentGatewayProperty", _
                String.Format("Executing stored procedure Billing_DirectPaymentGatewayPropertyGet with parameters - FormPasedPaymentGatewayId {0}", _
                DirectPaymentGatewayId_param))

      '//Execute the stored proc to read from the DirectPaymentGatewayProperty table.
      returnValue = BillingDB.Billing_DirectPaymentGatewayPropertyGet(connection, DirectPaymentGatewayId_param, PropertyName, reader)

      '//Successful completion of stored proc.
      If returnValue = 0 Then
        ' Read is called once, so any further rows for the same id and name are ignored.
        If reader.Read = True Then

          Dim directPaymentGatewayId As Integer = CInt(reader("DirectPaymentGatewayId"))
          Dim dppropertyName As String = CStr(reader("PropertyName"))
          Dim dpvalue As String = CStr(reader("Value"))
          ' Dates are stored as Long tick counts and rebuilt as UTC; for example 864000000000
          ' ticks, one day of 100-nanosecond ticks, becomes midnight on the second day of year 1.
          ' Save writes CreationDateUTC.Ticks, so the value round-trips.
          Dim creationDate As New Date(CLng(reader("CreationDate")), Global.System.DateTimeKind.Utc)
          Dim lastModifiedDate As New Date(CLng(reader("LastModifiedDate")), Global.System.DateTimeKind.Utc)

          objDirectPaymentGatewayProperty = New DirectPaymentGatewayProperty(directPaymentGatewayId, dppropertyName, dpvalue, creationDate, lastModifiedDate)
          DirectPaymentGatewayPropertyRef = objDirectPaymentGatewayProperty
          ' Closed once the row is consumed; the Finally block still disposes the reader on every
          ' path where it was assigned.
          reader.Close()

        End If

        Log.Debug(LOG_HEADER_NAME, CLASS_NAME, _
                  "GetDirectPaymentGatewayProperty", _
                  "The stored procedure Billing_DirectPaymentGatewayPropertyGet executed successfully.")

        result.SetResponse(ResponseStatus.NO_ERROR_RESPONSE, _
                          2, _
                          "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                          "Generic", _
                          "storedprocedurename=Billing_DirectPaymentGatewayPropertyGet")
      End If
    Catch errException As SqlException
      Log.Error(LOG_HEADER_NAME, CLASS_NAME, _
                "GetDirectPaymentGatewayProperty", _
                "The stored procedure Billing_DirectPaymentGatewayPropertyGet failed with the following exceptions...")

      result.SetResponse(ResponseStatus.ERROR_RESPONSE, _
                         3, _
                         "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                         "Generic", _
                         "storedprocedurename=Billing_DirectPaymentGatewayPropertyGet")

      For Each errEx As SqlError In errException.Errors
        Log.Error(LOG_HEADER_NAME, CLASS_NAME, _
                  "GetDirectPaymentGatewayProperty", _
                  String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", errEx.Procedure, errEx.Number, errEx.Message))
      Next

      ' Includes the requested id and name so a failed lookup can be traced back to its inputs.
      result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve DirectPaymentGatewayProperty (DirectPaymentGatewayId_param: {0} : PropertyName {1} : {2}", _
                                      DirectPaymentGatewayId_param, PropertyName, errException.StackTrace)
    Finally
      ' The reader is released before the connection is closed.
      If reader IsNot Nothing Then
        reader.Dispose()
      End If

      If connection.State = ConnectionState.Open Then
        connection.Close()
        connection.Dispose()
      End If
    End Try

    Return result

  End Function


  '//Gets the DirectPaymentGatewayProperties from the data stores and hydrates
  '//DirectPaymentGatewayProperty objects with the data from those stores.
  Public Function GetDirectPaymentGatewayProperties(ByVal DirectPaymentGatewayId_param As Integer, ByRef DirectPaymentGatewayPropertiesRef As DirectPaymentGatewayPropertyCollection) As Result
    ' Appends one DirectPaymentGatewayProperty per returned row to the caller's collection. The
    ' collection must already exist and is not cleared first, so repeated calls accumulate
    ' entries. Zero rows still yields a success Result with the collection unchanged.
    Dim returnValue As Integer
    Dim result As New Result
    Dim connection As New SqlConnection
    Dim reader As IDataReader = Nothing
    Dim objDirectPaymentGatewayProperty As DirectPaymentGatewayProperty

    Log.Debug(LOG_HEADER_NAME, CLASS_NAME, _
              "GetDirectPaymentGatewayProperties", _
              "Attempting to retrieve Orders from the database.")

    '//Get the connection string and assign it to the
    '//connection object.
    connection.ConnectionString = HelmData.GetInstance().GetConnStr

    Try
      '//Open the connection.
      connection.Open()
      Log.Debug(LOG_HEADER_NAME, CLASS_NAME, _
                "GetDirectPaymentGatewayProperties", _
                String.Format("Executing stored procedure Billing_DirectPaymentGatewayPropertiesGet with DirectPaymentGatewayId_param {0}.", _
                DirectPaymentGatewayId_param))

      '//Execute the stored proc to read from the DirectPaymentGatewayProperty table.
      returnValue = BillingDB.Billing_DirectPaymentGatewayPropertiesGet(connection, DirectPaymentGatewayId_param, reader)

      '//Successful completion of stored proc.
      If returnValue = 0 Then
        ' Each row uses the same column names and tick-to-UTC conversion as the single-property
        ' read.
        Do While reader.Read = True

          Dim directPaymentGatewayId As Integer = CInt(reader("DirectPaymentGatewayId"))
          Dim propertyName As String = CStr(reader("PropertyName"))
          Dim value As String = CStr(reader("Value"))
          Dim creationDate As New Date(CLng(reader("CreationDate")), Global.System.DateTimeKind.Utc)
          Dim lastModifiedDate As New Date(CLng(reader("LastModifiedDate")), Global.System.DateTimeKind.Utc)

          objDirectPaymentGatewayProperty = New DirectPaymentGatewayProperty(directPaymentGatewayId, propertyName, value, creationDate, lastModifiedDate)
          ' Entries are added in the order the stored procedure returns rows.
          DirectPaymentGatewayPropertiesRef.Add(objDirectPaymentGatewayProperty)

        Loop
        reader.Close()

        Log.Debug(LOG_HEADER_NAME, CLASS_NAME, _
                  "GetDirectPaymentGatewayProperties", _
                  "The stored procedure DirectPaymentGatewayPropertiesGet executed successfully.")

        result.SetResponse(ResponseStatus.NO_ERROR_RESPONSE, _
                          2, _
                          "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                          "Generic", _
                          "storedprocedurename=DirectPaymentGatewayPropertiesGet")
      End If
    Catch errException As SqlException
      Log.Error(LOG_HEADER_NAME, CLASS_NAME, _
                "GetDirectPaymentGatewayProperties", _
                "The stored procedure Billing_DirectPaymentGatewayPropertiesGet failed with the following exceptions...")

      result.SetResponse(ResponseStatus.ERROR_RESPONSE, _
                         3, _
                         "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                         "Generic", _
                         "storedprocedurename=Billing_DirectPaymentGatewayPropertiesGet")

      For Each errEx As SqlError In errException.Errors
        Log.Error(LOG_HEADER_NAME, CLASS_NAME, _
                  "GetDirectPaymentGatewayProperties", _
                  String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", errEx.Procedure, errEx.Number, errEx.Message))
      Next

      result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve DirectPaymentGatewayProperties: {0}", _
                                      errException.StackTrace)
    Finally
      If reader IsNot Nothing Then
        reader.Dispose()
      End If

      If connection.State = ConnectionState.Open Then
        connection.Close()
        connection.Dispose()
      End If
    End Try

    Return result

  End Function

  '//Saves the DirectPaymentGatewayProperty.
  Public Function Save(ByRef DirectPaymentGatewayPropertyRef As DirectPaymentGatewayProperty) As Result
    ' IsNew selects an insert; otherwise IsDirty selects an update. An object that is neither
    ' sends nothing to the database and gets back a Result with no response set.
    Dim returnValue, newId, errCount As Integer
    Dim result As New Result()
    Dim connection As New SqlConnection
    ' Collects parameter values only for the debug log message; it is not sent to the database.
    Dim sbSpParams As New StringBuilder

    Log.Debug(LOG_HEADER_NAME, CLASS_NAME, _
         "Save", _
         "Attempting to save DirectPaymentGatewayProperty data to the database.")

    ' A new object takes the insert path even if IsDirty is also set.
    If DirectPaymentGatewayPropertyRef.IsNew Then

      '//Get the connection string.
      connection.ConnectionString = HelmData.GetInstance().GetConnStr

      Try
        '//Build the print of the parameters expecting.
        sbSpParams.AppendFormat("(@DirectPaymentGatewayId: {0}, @PropertyName {1} @Value {2}", _
          DirectPaymentGatewayPropertyRef.DirectPaymentGatewayId, DirectPaymentGatewayPropertyRef.PropertyName, _
                DirectPaymentGatewayPropertyRef.Value)
        ' The creation date is logged and stored as its tick count, matching the Long columns that
        ' the read methods convert back to UTC dates.
        sbSpParams.AppendFormat("CreationDate: {0})", DirectPaymentGatewayPropertyRef.CreationDateUTC.Ticks)
        connection.Open()
        Log.Debug(LOG_HEADER_NAME, CLASS_NAME, _
                  "Save", _
                  String.Format("Executing stored procedure Billing_DirectPaymentGatewayPropertyUpdate with parameters {0}.", _
                  sbSpParams.ToString))

        '//Execute the stored proc to insert into the DirectPaymentGatewayProperty table.
        returnValue = BillingDB.Billing_DirectPaymentGatewayPropertyAdd(connection, _
                                                                        DirectPaymentGatewayPropertyRef.DirectPaymentGatewayId, _
                                                                        DirectPaymentGatewayPropertyRef.PropertyName, _
                                                                        DirectPaymentGatewayPropertyRef.Value, _
                                                                        DirectPaymentGatewayPropertyRef.CreationDateUTC.Ticks, _
                                                                        errCount)


        '//Successful completion of stored proc.
        If returnValue = 0 Then
          Log.Debug(LOG_HEADER_NAME, CLASS_NAME, _
                "Save", _
                "The stored procedure Billing_DirectPaymentGatewayPropertyAdd executed successfully.")

          '//Set the results of this transaction.
          result.SetResponse(ResponseStatus.NO_ERROR_RESPONSE, _
                             2, _
                             "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                             "Generic", _
                             "storedprocedurename=Billing_DirectPaymentGatewayPropertyAdd")

          result.SetInteger(newId)
          '//Set the DirectPaymentGatewayProperty to not be new.
          DirectPaymentGatewayPropertyRef.IsNew = False
          ' With both flags cleared after success, a second Save with no further changes does
          ' nothing.
          DirectPaymentGatewayPropertyRef.IsDirty = False

        End If
      Catch errException As SqlException
        ' On failure the flags are left unchanged, so a later Save on the same object retries the
        ' insert.
        Log.Error(LOG_HEADER_NAME, CLASS_NAME, _
                  "Save", _
                  "The stored procedure Billing_DirectPaymentGatewayPropertyAdd failed with the following exceptions...")

        result.SetResponse(ResponseStatus.ERROR_RESPONSE, _
                        3, _
                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                        "Generic", _
                        "storedprocedurename=Billing_DirectPaymentGatewayPropertyAdd")

        For Each errEx As SqlError In errException.Errors
          Log.Error(LOG_HEADER_NAME, CLASS_NAME, _
                    "Save", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", errEx.Procedure, errEx.Number, errEx.Message))
        Next

        result.AdvancedErrors = String.Format("An exception occurred while attempting to add an DirectPaymentGatewayProperty: {0}", errException.StackTrace)
      Finally
        If connection.State = ConnectionState.Open Then
          connection.Close()
          connection.Dispose()
        End If
      End Try
    Else
      ' Only a changed existing object is updated. Both OriginalPropertyName and the current
      ' PropertyName are sent, so the procedure receives the name the row was stored under
      ' alongside any new name. LastModifiedDateUTC.Ticks is sent rather than the creation date.
      If DirectPaymentGatewayPropertyRef.IsDirty Then
        '//Get the connection string.
        connection.ConnectionString = HelmData.GetInstance().GetConnStr

        Try
          connection.Open()
          Log.Debug(LOG_HEADER_NAME, CLASS_NAME, _
                    "Save", _
                    String.Format("Executing stored procedure Billing_DirectPaymentGatewayPropertyUpdate with parameters {0}.", _
                    sbSpParams.ToString))

          '//Build the print of the parameters expecting.
          sbSpParams.AppendFormat("@DirectPaymentGatewayId: {0}, @OriginalPropertyName {1}, @PropertyName {2}, @Value {3} ", _
                                  DirectPaymentGatewayPropertyRef.DirectPaymentGatewayId, _
                                                                                             DirectPaymentGatewayPropertyRef.OriginalPropertyName, _
                                                                                             DirectPaymentGatewayPropertyRef.PropertyName, _
                                                                                             DirectPaymentGatewayPropertyRef.Value)
          '//Execute the stored proc to update the DirectPaymentGatewayProperty table.
          returnValue = BillingDB.Billing_DirectPaymentGatewayPropertyUpdate(connection, _
                                                                          DirectPaymentGatewayPropertyRef.DirectPaymentGatewayId, _
                                                                        DirectPaymentGatewayPropertyRef.OriginalPropertyName, _
                                                                        DirectPaymentGatewayPropertyRef.PropertyName, _
                                                                        DirectPaymentGatewayPropertyRef.Value, _
                                                                        DirectPaymentGatewayPropertyRef.LastModifiedDateUTC.Ticks, _
                                                                        errCount)


          '//Successful completion of stored proc.
          If returnValue = 0 Then
            Log.Debug(LOG_HEADER_NAME, CLASS_NAME, _
                      "Save", _
                      "The stored procedure Billing_DirectPaymentGatewayPropertyUpdate executed successfully.")

            '//Set the results of this transaction.
            result.SetResponse(ResponseStatus.NO_ERROR_RESPONSE, _
                               2, _
                               "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                               "Generic", _
                               "storedprocedurename=Billing_DirectPaymentGatewayPropertyUpdate")

            '//Set the DirectPaymentGatewayProperty to not be new.
            DirectPaymentGatewayPropertyRef.IsNew = False
            ' IsNew is already False on this path; both flags are reset so the object counts as
            ' clean until it is changed again.
            DirectPaymentGatewayPropertyRef.IsDirty = False

          End If
        Catch errException As SqlException
          ' As on the insert path, a failed update leaves IsDirty set, so a later Save retries.
          Log.Error(LOG_HEADER_NAME, CLASS_NAME, _
                    "Save", _
                    "The stored procedure Billing_DirectPaymentGatewayPropertyUpdate failed with the following exceptions...")

          result.SetResponse(ResponseStatus.ERROR_RESPONSE, _
                            3, _
                            "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                            "Generic", _
                            "storedprocedurename=Billing_DirectPaymentGatewayPropertyUpdate")

          For Each errEx As SqlError In errException.Errors
            Log.Error(LOG_HEADER_NAME, CLASS_NAME, _
                      "Save", _
                      String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", errEx.Procedure, errEx.Number, errEx.Message))
          Next

          result.AdvancedErrors = String.Format("An exception occurred while attempting to update an DirectPaymentGatewayProperty: {0}", errException.StackTrace)
        Finally
          ' Same cleanup as the insert path, applied to the update connection.
          If connection.State = ConnectionState.Open Then
            connection.Close()
            connection.Dispose()
          End If
        End Try
      End If
    End If

    ' A Result is returned on every path; when no branch set a response, it is the
    ' default-constructed Result.
    Return result

  End Function
End Class
End Namespace
