' Reads, creates, updates and deletes the payment-gateway property rows through BillingDB
' stored-procedure wrappers, reporting each outcome as a Result instead of throwing. Callers reach
' the single shared engine through GetInstance. Create builds a property with IsNew set and hands
' it to its own Save, which then takes the insert path; the collection's Create and Entry call
' Create and GetAccountFormBasedPaymentGatewayProperty and add what comes back. Each database
' method opens its own SqlConnection from HelmData's connection string and closes it in Finally.
' Dates are stored as UTC tick counts and read back by rebuilding DateTime values with
' DateTimeKind.Utc.
Imports System.Data.SqlClient
Imports System.Text

Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

Namespace Billing

''' <summary>
''' manipulates AccountFormBasedPaymentGatewayProperty entities.
''' </summary>
''' <remarks>
''' This class is used for manipulating AccountFormBasedPaymentGatewayProperty database objects.
''' </remarks>
Public Class AccountFormBasedPaymentGatewayPropertyEngine

#Region "Private Members"

    ''' <summary>
    ''' Shared instance that GetInstance creates on the first call and returns on every later call;
    ''' the private constructor leaves GetInstance as the only way to get an engine.
    ''' </summary>
    Private Shared _engine As AccountFormBasedPaymentGatewayPropertyEngine
    Private Const CLASS_NAME As String = "AccountFormBasedPaymentGatewayPropertyEngine"

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Creates a new instance of the <c>AccountFormBasedPaymentGatewayPropertyEngine</c> class.
    ''' </summary>
    ''' <remarks>
    ''' This class should not be used as a public constructor. Instead
    ''' getting an object instance should be done by calling <c>GetInstance</c>.
    ''' </remarks>
    Private Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")

    End Sub

#End Region

#Region "Public  Shared Methods"

    ''' <summary>
    ''' Retrieves an instance of the <c>AccountFormBasedPaymentGatewayPropertyEngine</c> class.
    ''' </summary>
    ''' <returns>A <c>AccountFormBasedPaymentGatewayPropertyEngine</c> object.</returns>
    Public Shared Function GetInstance() As AccountFormBasedPaymentGatewayPropertyEngine

        ' Lazy creation, so the constructor and its debug log run only on the first call; later
        ' calls skip this branch and return the stored object.
        If (_engine Is Nothing) Then
            _engine = New AccountFormBasedPaymentGatewayPropertyEngine
        End If
        Return _engine

    End Function

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Create an AccountFormBasedPaymentGatewayProperty object.
    ''' </summary>
    ''' <param name="AccountFormBasedPaymentGatewayId">The AccountFormBasedPaymentGateway identifier.</param>
    ''' <param name="PropertyName">The name of the property key.</param>
    ''' <param name="Value">The value of the property.</param>
    ''' <param name="AccountFormBasedPaymentGatewayPropertyRef">The created <c>AccountFormBasedPaymentGatewayProperty</c> object.</param>
    ''' <returns>A <c>Result</c> object.</returns>
    Public Function Create(ByVal AccountFormBasedPaymentGatewayId As Integer, ByVal PropertyName As String, ByVal Value As String, ByRef AccountFormBasedPaymentGatewayPropertyRef As AccountFormBasedPaymentGatewayProperty) As Result
        ' Stays Nothing until Save returns or the Catch block builds an error Result, so callers
        ' always get a non-Nothing Result from this method.
        Dim actionResult As Result = Nothing
        Dim timestamp As DateTime

        ' One timestamp serves as both creation and last-modified time, so a new property starts
        ' with the two values equal.
        timestamp = DateTime.UtcNow

        Try

            ' The ByRef argument is replaced before Save runs, so the caller gets the new object
            ' whether or not the save succeeds; the collection's Create adds it only when Status
            ' is Success.
            AccountFormBasedPaymentGatewayPropertyRef = New AccountFormBasedPaymentGatewayProperty(AccountFormBasedPaymentGatewayId, PropertyName, Value, timestamp, timestamp)
            ' Save picks its branch from IsNew: True routes to the Add stored procedure, and
            ' without this flag Save would try the Update path or do nothing.
            AccountFormBasedPaymentGatewayPropertyRef.IsNew = True
            ' Save returns its own Result with Success code 2 or SQL Error code 3; that Result is
            ' passed back to the caller unchanged.
            actionResult = AccountFormBasedPaymentGatewayPropertyRef.Save()

            If (actionResult.Status = ResponseStatus.Success) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Successfully created AccountFormBasedPaymentGatewayProperty '{0}'.", PropertyName))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to create AccountFormBasedPaymentGatewayProperty '{0}'.", PropertyName))
            End If
        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("The exception {0} occurred while attempting to create a AccountFormBasedPaymentGatewayProperty.", ex.Message))
            ' Any exception in building or saving the object, not only a SqlException, ends up
            ' here and gives an Error result with code 1 and the stack trace in AdvancedErrors.
            actionResult = New Result
            actionResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

            actionResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create a AccountFormBasedPaymentGatewayProperty: {0}.", ex.StackTrace)
        End Try

        Return actionResult

    End Function

    ''' <summary>
    ''' delete an AccountFormBasedPaymentGatewayProperty from the database.
    ''' </summary>
    ''' <param name="AccountFormBasedPaymentGatewayPropertyRef">The AccountFormBasedPaymentGatewayProperty object to be deleted.</param>
    ''' <returns>A <c>Result</c> object.</returns>
    Public Function Delete(ByRef AccountFormBasedPaymentGatewayPropertyRef As AccountFormBasedPaymentGatewayProperty) As Result

        ' Built at the start and only changed by SetResponse, so when the stored procedure returns
        ' a nonzero value the caller gets this Result without any response set.
        Dim actionResult As New Result
        Dim sqlEx As SqlException
        Dim connection As New SqlConnection
        ' Passed as the last argument to the delete wrapper; its value after the call is not read
        ' in this method.
        Dim accountFormBasedPaymentId As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete a AccountFormBasedPaymentGatewayProperty from the database.")


        ' The connection string is set before the Try, so an error in getting it reaches the
        ' caller as an exception, not as an Error result.
        connection.ConnectionString = Core.Data.HelmData.GetInstance.GetConnStr

        Try
            connection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Executing stored procedure Billing_Account_FormBasedPaymenGatewayDelete with parameters (@PropertyName: {0}).", AccountFormBasedPaymentGatewayPropertyRef.PropertyName))

            Dim returnValue As Integer

            ' The row is chosen by the object's property identifier and PropertyName; the gateway
            ' id the collection is keyed by is not passed.
            returnValue = BillingDB.Billing_Account_FormBasedPaymentGatewayPropertyDelete(connection, AccountFormBasedPaymentGatewayPropertyRef.AccountFormBasedPaymentGatewayPropertyId, AccountFormBasedPaymentGatewayPropertyRef.PropertyName, accountFormBasedPaymentId)


            ' Zero from the wrapper counts as success and sets Success code 2; any other value
            ' leaves the Result with no response set, as described above.
            If (returnValue = 0) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure Billing_Account_FormBasedPaymenGatewayDelete executed successfully.")
                actionResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_Account_FormBasedPaymenGatewayDelete")
            End If

        Catch sqlEx
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure Billing_Account_FormBasedPaymenGatewayDelete failed with the following exceptions...")
            actionResult.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_Account_FormBasedPaymenGatewayDelete")

            Dim anError As SqlError
            ' Each SqlError in the exception is logged on its own, so a batch that raised several
            ' errors shows every procedure, number and message.
            For Each anError In sqlEx.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", anError.Procedure, anError.Number, anError.Message))
            Next

            actionResult.AdvancedErrors = String.Format("An exception occurred while attempting to delete an Order: {0}", sqlEx.StackTrace)

        Finally
            ' The connection is closed and disposed only when it is still open. Exceptions other
            ' than SqlException are not caught in this method and reach the caller after this
            ' block runs.
            If (connection.State = ConnectionState.Open) Then
                connection.Close()
                connection.Dispose()
            End If
        End Try

        Return actionResult

    End Function

    ''' <summary>
    ''' Retrieves an AccountFormBasedPaymentGatewayProperty from the database
    ''' </summary>
    ''' <param name="AccountFormBasedPaymentGatewayId"></param>
    ''' <param name="PropertyName"></param>
    ''' <param name="AccountFormBasedPaymentGatewayPropertyRef"></param>
    ''' <returns>A <c>Result</c> object.</returns>
    Public Function GetAccountFormBasedPaymentGatewayProperty(ByVal AccountFormBasedPaymentGatewayId As Integer, ByVal PropertyName As String, ByRef AccountFormBasedPaymentGatewayPropertyRef As AccountFormBasedPaymentGatewayProperty) As Result

        ' Success is set whenever the stored procedure returns zero, even when no row matches, so
        ' callers must check the ByRef object, as the collection's Entry does with its IsNot
        ' Nothing test.
        Dim actionResult As New Result
        Dim sqlEx As SqlException
        Dim connection As New SqlConnection
        Dim reader As IDataReader = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccountFormBasedPaymentGatewayProperty", "Attempting to retrieve Form Based Payment Gateways from the database.")

        connection.ConnectionString = Core.Data.HelmData.GetInstance.GetConnStr

        Try
            connection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccountFormBasedPaymentGatewayProperty", String.Format("Executing stored procedure Billing_AccountFormBasedPaymentGatewayPropertyGet with parameters - AccountFormBasedPaymentGatewayId {0}, PropertyName {1}", AccountFormBasedPaymentGatewayId, PropertyName))
            Dim returnValue As Integer

            ' The wrapper gives back an open reader through the ByRef argument; the reader depends
            ' on the connection, which stays open until the Finally block.
            returnValue = BillingDB.Billing_Account_FormBasedPaymentGatewayPropertyGet(connection, AccountFormBasedPaymentGatewayId, PropertyName, reader)

            If returnValue = 0 Then
                Dim accountFormBasedPaymentGatewayId_local As Integer
                Dim propertyName_local As String
                Dim value_local As String
                Dim creationDate_local As DateTime
                Dim lastModifiedDate_local As DateTime
                ' Only the first row is read; if the procedure returns none, the ByRef object is
                ' left as the caller passed it, which is Nothing when called from Entry.
                If (reader.Read()) Then


                    accountFormBasedPaymentGatewayId_local = reader("AccountFormBasedPaymentGatewayId")
                    propertyName_local = reader("PropertyName")
                    value_local = reader("Value")
                    ' CreationDate holds a tick count, the value Save writes from
                    ' CreationDateUTC.Ticks, so building a DateTime from it with Kind Utc gives
                    ' back the same UTC instant.
                    creationDate_local = New DateTime(reader("CreationDate"), DateTimeKind.Utc)
                    lastModifiedDate_local = New DateTime(reader("LastModifiedDate"), DateTimeKind.Utc)

                    ' The row's property identifier is not passed to this constructor, so the
                    ' object is built only from gateway id, name, value and the two dates.
                    AccountFormBasedPaymentGatewayPropertyRef = New AccountFormBasedPaymentGatewayProperty(accountFormBasedPaymentGatewayId_local, propertyName_local, value_local, creationDate_local, lastModifiedDate_local)
                    ' The reader is closed early only when a row was found; the Finally block
                    ' disposes it in every case where it was set.
                    reader.Close()
                End If

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccountFormBasedPaymentGatewayProperty", "The stored procedure Billing_AccountFormBasedPaymentGatewayPropertyGet executed successfully.")
                actionResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_AccountFormBasedPaymentGatewayPropertyGet")
            End If

        Catch sqlEx
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccountFormBasedPaymentGatewayProperty", "The stored procedure Billing_AccountFormBasedPaymentGatewayPropertyGet failed with the following exceptions...")
            actionResult.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_AccountFormBasedPaymentGatewayPropertyGet")

            Dim anError As SqlError
            For Each anError In sqlEx.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccountFormBasedPaymentGatewayProperty", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", anError.Procedure, anError.Number, anError.Message))
            Next

            ' The gateway id and property name are written into AdvancedErrors along with the
            ' stack trace, so a failed lookup can be tied to the key that was asked for.
            actionResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve AccountFormBasedPaymentGatewayProperty (AccountFormBasedPaymentId: {0} : PropertyName {1} : {2}", AccountFormBasedPaymentGatewayId, PropertyName, sqlEx.StackTrace)

        Finally
            ' Dispose runs before the connection is closed, so the reader is released while its
            ' connection is still open.
            If (reader IsNot Nothing) Then
                reader.Dispose()
            End If

            If (connection.State = ConnectionState.Open) Then
                connection.Close()
                connection.Dispose()
            End If
        End Try

        Return actionResult

    End Function

    ''' <summary>
    ''' Retrieves the AccountFormBasedPaymentGatewayProperties from the database.
    ''' </summary>
    ''' <param name="AccountFormBasedPaymentGatewayId_param"></param>
    ''' <param name="FormBasedPaymentGatewayPropertiesRef"></param>
    ''' <returns>A <c>Result</c> object.</returns>
    Public Function GetAccountFormBasedPaymentGatewayProperties(ByVal AccountFormBasedPaymentGatewayId_param As Integer, ByRef FormBasedPaymentGatewayPropertiesRef As AccountFormBasedPaymentGatewayPropertyCollection) As Result

        ' Like the single-row lookup, Success code 2 is set when the procedure returns zero, even
        ' if it yields no rows and the collection stays empty.
        Dim actionResult As New Result
        Dim sqlEx As SqlException
        Dim connection As New SqlConnection
        Dim reader As IDataReader = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccountFormBasedPaymentGatewayProperties", "Attempting to retrieve Orders from the database.")

        connection.ConnectionString = Core.Data.HelmData.GetInstance.GetConnStr

        Try
            ' A collection passed in is reused and the rows are appended to it without clearing
            ' it; a new one is made, keyed to the gateway id, only when the caller passes Nothing.
            If (FormBasedPaymentGatewayPropertiesRef Is Nothing) Then
                FormBasedPaymentGatewayPropertiesRef = New AccountFormBasedPaymentGatewayPropertyCollection(AccountFormBasedPaymentGatewayId_param)
            End If
            connection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccountFormBasedPaymentGatewayProperties", String.Format("Executing stored procedure Billing_FormBasedPaymentGatewayPropertiesGet with FormBasedPaymentGatewayId_param {0}.", AccountFormBasedPaymentGatewayId_param))
            Dim returnValue As Integer

            ' The procedure is called with the gateway id alone, so every property row for that
            ' gateway is returned.
            returnValue = BillingDB.Billing_Account_FormBasedPaymentGatewayPropertiesGet(connection, AccountFormBasedPaymentGatewayId_param, reader)

            If (returnValue = 0) Then

                Dim gatewayProperty As AccountFormBasedPaymentGatewayProperty
                Dim accountFormBasedPaymentGatewayId_local As Integer
                Dim propertyName_local As String
                Dim value_local As String
                Dim creationDate_local As DateTime
                Dim lastModifiedDate_local As DateTime

                ' Each row turns into one new property object; the loop ends when Read returns
                ' False, so zero rows leaves the collection unchanged.
                Do While (reader.Read())

                    accountFormBasedPaymentGatewayId_local = reader("AccountFormBasedPaymentGatewayId")
                    propertyName_local = reader("PropertyName")
                    value_local = reader("Value")
                    ' Same tick-to-UTC conversion as in the single-row lookup, so dates loaded
                    ' here match those loaded one property at a time.
                    creationDate_local = New DateTime(reader("CreationDate"), DateTimeKind.Utc)
                    lastModifiedDate_local = New DateTime(reader("LastModifiedDate"), DateTimeKind.Utc)

                    gatewayProperty = New AccountFormBasedPaymentGatewayProperty(accountFormBasedPaymentGatewayId_local, propertyName_local, value_local, creationDate_local, lastModifiedDate_local)

                    ' Add is called straight on the collection rather than through its Entry
                    ' property, so no database lookup is triggered per row.
                    FormBasedPaymentGatewayPropertiesRef.Add(gatewayProperty)
                Loop

                ' Closed here only on the success path; the Finally block disposes the reader
                ' whether or not the loop ran.
                reader.Close()
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccountFormBasedPaymentGatewayProperties", "The stored procedure Billing_Account_FormBasedPaymentGatewayPropertiesGet executed successfully.")
                actionResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_Account_FormBasedPaymentGatewayPropertiesGet")
            End If

        Catch sqlEx
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccountFormBasedPaymentGatewayProperties", "The stored procedure Billing_Account_FormBasedPaymentGatewayPropertiesGet failed with the following exceptions...")
            actionResult.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_Account_FormBasedPaymentGatewayPropertiesGet")

            Dim anError As SqlError
            For Each anError In sqlEx.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccountFormBasedPaymentGatewayProperties", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", anError.Procedure, anError.Number, anError.Message))
            Next

            actionResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve AccountFormBasedPaymentGatewayProperties: {0}", sqlEx.StackTrace)

        Finally
            If (reader IsNot Nothing) Then
                reader.Dispose()
            End If

            If (connection.State = ConnectionState.Open) Then
                connection.Close()
                connection.Dispose()
            End If
        End Try

        Return actionResult

    End Function

    ''' <summary>
    ''' Save the AccountFormBasedPaymentGatewayProperty.
    ''' </summary>
    ''' <param name="AccountFormBasedPaymentGatewayPropertyRef">A <c>AccountFormBasedPaymentGatewayProperty</c> object.</param>
    ''' <returns>A <c>Result</c> object.</returns>
    Public Function Save(ByRef AccountFormBasedPaymentGatewayPropertyRef As AccountFormBasedPaymentGatewayProperty) As Result

        ' Returned with no response set when the property is neither new nor dirty, since neither
        ' branch below runs in that case.
        Dim actionResult As New Result
        Dim sqlEx As SqlException
        Dim connection As New SqlConnection
        Dim text As New StringBuilder

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save AccountFormBasedPaymentGatewayProperty data to the database.")
        Dim retval As Integer
        ' Passed as the last argument to both the Add and Update wrappers; its value after the
        ' call is not read in this method.
        Dim accountFormBasedPaymentGatewayId As Integer

        'Save a new AccountFormBasedPaymentGatewayProperty right away.
        If (AccountFormBasedPaymentGatewayPropertyRef.IsNew) Then
            ' Insert path for objects marked IsNew, such as those built by Create; the Add wrapper
            ' gets the creation time as ticks.
            connection.ConnectionString = Core.Data.HelmData.GetInstance.GetConnStr

            Try
                ' The parameter text is built only for the debug log entry and is not sent to the
                ' database.
                text.AppendFormat("(@AccountFormBasedPaymentGatewayPropertyId: {0}, @PropertyName {1}, @Value {2} ", AccountFormBasedPaymentGatewayPropertyRef.AccountFormBasedPaymentGatewayPropertyId, AccountFormBasedPaymentGatewayPropertyRef.PropertyName, AccountFormBasedPaymentGatewayPropertyRef.Value)
                text.AppendFormat("CreationDate: {0})", AccountFormBasedPaymentGatewayPropertyRef.CreationDateUTC.Ticks)
                connection.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure Billing_AccountFormBasedPaymentGatewayPropertyUpdate with parameters {0}.", text.ToString()))

                ' Gets the property identifier, name, value and creation ticks; the last-modified
                ' time is not passed on insert.
                retval = BillingDB.Billing_Account_FormBasedPaymentGatewayPropertyAdd(connection, AccountFormBasedPaymentGatewayPropertyRef.AccountFormBasedPaymentGatewayPropertyId, AccountFormBasedPaymentGatewayPropertyRef.PropertyName, AccountFormBasedPaymentGatewayPropertyRef.Value, AccountFormBasedPaymentGatewayPropertyRef.CreationDateUTC.Ticks, accountFormBasedPaymentGatewayId)

                ' Only a zero return clears IsNew and IsDirty, so after a failed insert the object
                ' stays new and a later Save tries the insert again.
                If (retval = 0) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_AccountFormBasedPaymentGatewayPropertyAdd executed successfully.")
                    actionResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_AccountFormBasedPaymentGatewayPropertyAdd")
                    ' The property identifier is stored in the Result so callers can read the key
                    ' of the saved row from it.
                    actionResult.SetInteger(AccountFormBasedPaymentGatewayPropertyRef.AccountFormBasedPaymentGatewayPropertyId)
                    AccountFormBasedPaymentGatewayPropertyRef.IsNew = False
                    AccountFormBasedPaymentGatewayPropertyRef.IsDirty = False
                End If
            Catch sqlEx
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_AccountFormBasedPaymentGatewayPropertyAdd failed with the following exceptions...")
                actionResult.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_AccountFormBasedPaymentGatewayPropertyAdd")

                Dim anError As SqlError
                For Each anError In sqlEx.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", anError.Procedure, anError.Number, anError.Message))
                Next

                actionResult.AdvancedErrors = String.Format("An exception occurred while attempting to add an AccountFormBasedPaymentGatewayProperty: {0}", sqlEx.StackTrace)

            Finally
                If (connection.State = ConnectionState.Open) Then
                    connection.Close()
                    connection.Dispose()
                End If
            End Try
        ElseIf (AccountFormBasedPaymentGatewayPropertyRef.IsDirty) Then

            ' Update path, reached only when the object is not new but has been marked dirty.
            connection.ConnectionString = Core.Data.HelmData.GetInstance.GetConnStr()

            Try
                text.AppendFormat("(@AccountFormBasedPaymentGatewayPropertyId: {0}, @PropertyName {1}, @Value {2} ", AccountFormBasedPaymentGatewayPropertyRef.AccountFormBasedPaymentGatewayPropertyId, AccountFormBasedPaymentGatewayPropertyRef.PropertyName, AccountFormBasedPaymentGatewayPropertyRef.Value)
                text.AppendFormat("CreationDate: {0})", AccountFormBasedPaymentGatewayPropertyRef.CreationDateUTC.Ticks)
                connection.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure Billing_AccountFormBasedPaymentGatewayPropertyUpdate with parameters {0}.", text.ToString))
                text.AppendFormat("(@AccountFormBasedPaymentGatewayPropertyId: {0}, @PropertyName {1}, @Value {2} ", AccountFormBasedPaymentGatewayPropertyRef.AccountFormBasedPaymentGatewayPropertyId, AccountFormBasedPaymentGatewayPropertyRef.PropertyName, AccountFormBasedPaymentGatewayPropertyRef.Value)

                ' Unlike the insert path, this passes the last-modified ticks, not the creation
                ' ticks, so an update records when the value last changed.
                retval = BillingDB.Billing_Account_FormBasedPaymentGatewayPropertyUpdate(connection, AccountFormBasedPaymentGatewayPropertyRef.AccountFormBasedPaymentGatewayPropertyId, AccountFormBasedPaymentGatewayPropertyRef.PropertyName, AccountFormBasedPaymentGatewayPropertyRef.Value, AccountFormBasedPaymentGatewayPropertyRef.LastModifiedDateUTC.Ticks, accountFormBasedPaymentGatewayId)

                ' Same rule as the insert path: the dirty flag is cleared only on a zero return,
                ' so a failed update leaves the object marked for a retry.
                If (retval = 0) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_AccountFormBasedPaymentGatewayPropertyUpdate executed successfully.")
                    actionResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_AccountFormBasedPaymentGatewayPropertyUpdate")
                    actionResult.SetInteger(AccountFormBasedPaymentGatewayPropertyRef.AccountFormBasedPaymentGatewayPropertyId)
                    AccountFormBasedPaymentGatewayPropertyRef.IsNew = False
                    AccountFormBasedPaymentGatewayPropertyRef.IsDirty = False
                End If
            Catch sqlEx
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_AccountFormBasedPaymentGatewayPropertyUpdate failed with the following exceptions...")
                actionResult.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_AccountFormBasedPaymentGatewayPropertyUpdate")

                Dim anError As SqlError
                For Each anError In sqlEx.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", anError.Procedure, anError.Number, anError.Message))
                Next

                actionResult.AdvancedErrors = String.Format("An exception occurred while attempting to update an AccountFormBasedPaymentGatewayProperty: {0}", sqlEx.StackTrace)

            Finally
                If (connection.State = ConnectionState.Open) Then
                    connection.Close()
                    connection.Dispose()
                End If
            End Try
        End If

        ' The Result holds Success code 2 with the property id, SQL Error code 3 with the stack
        ' trace, or no response when nothing was saved.
        Return actionResult

    End Function

#End Region

End Class

End Namespace
