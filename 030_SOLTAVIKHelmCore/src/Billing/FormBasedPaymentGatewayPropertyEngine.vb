' Stores and reads the form properties of a payment gateway through BillingDB stored-procedure
' wrappers. Each property carries a name, friendly name, type, data type, pattern, range, default,
' required flag and display order. SQL failures come back as a Result carrying status and error
' details rather than being thrown. Callers reach the one shared engine through GetInstance.
' Create builds a new FormBasedPaymentGatewayProperty, flags it as new and saves it, while Save
' picks the add or update procedure from the object's IsNew and IsDirty flags. Every database
' method opens its own SqlConnection and closes it in Finally, and dates travel as UTC tick
' counts.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports SOLTAVIK.Helm.Response

Namespace Billing

    ''' <summary>
    ''' The constructor is private, so the one instance held in _engine is reached only through
    ''' GetInstance; apart from that reference the engine keeps no state between calls.
    ''' </summary>
    Public Class FormBasedPaymentGatewayPropertyEngine

#Region "Singleton Members"

        'Reference to singleton object
        Dim Shared _engine As FormBasedPaymentGatewayPropertyEngine = Nothing

        ''' <summary>
        ''' Passed as the class argument on every Log call so that debug and error lines from this
        ''' engine can be told apart.
        ''' </summary>
        Private Const CLASS_NAME As String = "FormBasedPaymentGatewayPropertyEngine"

#End Region

#Region "Private methods"

        ''' <summary>
        ''' Private so that code outside the class cannot create instances, leaving GetInstance as
        ''' the only way to get the engine.
        ''' </summary>
        Private Sub New()
            ' Runs once per instance, which with the singleton means on the first GetInstance
            ' call.
            SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")
        End Sub

#End Region

#Region "Public methods"

        '
        ' Singleton Methods
        '

        Public Shared Function GetInstance() As FormBasedPaymentGatewayPropertyEngine
            ' Lazy creation: the first call builds the instance and every later call returns that
            ' same object.
            If _engine Is Nothing Then
                _engine = New FormBasedPaymentGatewayPropertyEngine
            End If
            ' Callers get the shared object, so any state later added to this class would be seen
            ' by every caller.
            Return _engine
        End Function      'GetInstance

        '
        ' Engine Specific Methods
        '

#Region "FormBasedPaymentGatewayProperty Specific Methods"

        '
        ' Create
        '

        Public Function Create(ByVal FormBasedPaymentGatewayId As Integer, PropertyName As String, FriendlyName As String, PropertyType As FormBasedPaymentGatewayProperty.enumGatewayPropertyType, DataType As String, RegularExpression As String, MinimumValue As Integer, MaximumValue As Integer, DefaultValue As String, Required As Boolean, DisplayOrder As Integer, ByRef FormBasedPaymentGatewayPropertyRef As FormBasedPaymentGatewayProperty) As Result

            'DEFINE VARIABLES
            Dim result As Result = Nothing
            ' Read once so that the creation and last-modified dates of the new object are exactly
            ' equal.
            Dim CurrentUTCDate As DateTime = DateTime.UtcNow

            ' Any exception here, not only a SqlException, is turned into an error Result rather
            ' than rethrown.
            Try
                'INIT
                FormBasedPaymentGatewayPropertyRef = New FormBasedPaymentGatewayProperty(FormBasedPaymentGatewayId, PropertyName, FriendlyName, PropertyType, DataType, RegularExpression, MinimumValue, MaximumValue, DefaultValue, Required, DisplayOrder, CurrentUTCDate, CurrentUTCDate)

                'IsNew
                FormBasedPaymentGatewayPropertyRef.IsNew = True

                ' The ByRef argument is assigned before this call, so the caller receives the
                ' built object even when the save fails. The IsNew flag set just above is what the
                ' engine's Save tests to choose the add procedure over the update one.
                result = FormBasedPaymentGatewayPropertyRef.Save()
                ' Only the log line depends on the status; the Result from Save is returned to the
                ' caller unchanged in both cases.
                If result.Status = ResponseStatus.Success Then
                    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Successfully created PropertyName '{0}'.", PropertyName))
                Else
                    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to create PropertyName '{0}'.", PropertyName))
                End If

            Catch ex As Exception
                ' Only the exception message goes to the log here.
                SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("The exception {0} occurred while attempting to create a FormBasedPaymentGatewayProperty.", ex.Message))
                result = New Result
                ' A fresh Result replaces any that Save may have produced, since the exception may
                ' have arisen before or during Save.
                result.SetResponse(ResponseStatus.Error, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                ' The stack trace, not the message, is placed in AdvancedErrors, so the two kinds
                ' of detail end up in different places.
                result.AdvancedErrors = (String.Format("The following exception occurred while attempting to create a FormBasedPaymentGatewayProperty: {0}.", ex.StackTrace))
            End Try
            Return result
        End Function      'Create

        '
        ' Delete
        '

        Public Function Delete(ByRef FormBasedPaymentGatewayPropertyRef As FormBasedPaymentGatewayProperty) As Result

            'DEFINE VARIABLES
            Dim result As New Result
            Dim ReturnCode As Integer
            ' The connection is created per call, and its string is assigned outside the Try, so
            ' an exception from GetConnStr reaches the caller without passing through the handlers
            ' below.
            Dim dbConnection As New SqlConnection

            SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete a FormBasedPaymentGatewayProperty from the database.")

            'SET CONNECTION STRING
            dbConnection.ConnectionString = SOLTAVIK.Helm.Core.Data.HelmData.GetInstance.GetConnStr()

            Try
                'OPEN THE DB CONNECTION
                dbConnection.Open()

                ' The log shows only the property name, although the row is also selected by
                ' gateway id.
                SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Executing stored procedure Billing_FormBasedPaymenGatewayDelete with parameters (@PropertyName: {0}).", FormBasedPaymentGatewayPropertyRef.PropertyName))

                'CALL THE STORED PROC
                Dim ExecCode As Integer
                ' The row is identified by the gateway id plus the property name taken from the
                ' passed object; the object's other fields play no part in the delete.
                ExecCode = BillingDB.Billing_FormBasedPaymentGatewayPropertyDelete(dbConnection, FormBasedPaymentGatewayPropertyRef.FormBasedPaymentGatewayId, FormBasedPaymentGatewayPropertyRef.PropertyName, ReturnCode)

                'CHECK IF SUCCESSFUL
                If ExecCode = 0 Then
                    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure Billing_FormBasedPaymenGatewayDelete executed successfully.")
                    ' Success is set only when the wrapper returns 0; for any other code the
                    ' Result is returned as constructed at the top, with no response set here.
                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_FormBasedPaymenGatewayDelete")
                End If

            Catch sqlEx As SqlException
                'HANDLE EXCEPTION(S)...
                SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure Billing_FormBasedPaymenGatewayDelete failed with the following exceptions...")

                ' Only SqlException is caught; other exceptions propagate to the caller after the
                ' Finally block has run.
                result.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_FormBasedPaymenGatewayDelete")

                Dim sqlErr As SqlError
                ' Each SqlError is logged on its own line, since one SqlException can carry
                ' several errors raised by the server.
                For Each sqlErr In sqlEx.Errors
                    SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
                Next

                result.AdvancedErrors = (String.Format("An exception occurred while attempting to delete an Order: {0}", sqlEx.StackTrace))
            Finally
                ' Close and Dispose run only for a connection that actually reached the Open
                ' state.
                If dbConnection.State = ConnectionState.Open Then
                    dbConnection.Close()
                    dbConnection.Dispose()
                End If
            End Try

            ' The same Result object is returned whichever path ran.
            Return result
        End Function      'Delete

        '
        ' Get
        '

        Public Function GetFormBasedPaymentGatewayProperty(ByVal FormBasedPaymentGatewayId_param As Integer, PropertyName As String, ByRef FormBasedPaymentGatewayPropertyRef As FormBasedPaymentGatewayProperty) As Result

            'DEFINE VARIABLES
            Dim result As New Result
            ' Each read method uses its own connection, so calls do not share an open connection.
            Dim dbConnection As New SqlConnection
            ' Starts as Nothing so the Finally block can tell whether the wrapper handed back a
            ' reader.
            Dim dbReader As IDataReader = Nothing

            SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGatewayProperty", "Attempting to retrieve Form Based Payment Gateways from the database.")

            'SET CONNECTION STRING
            dbConnection.ConnectionString = SOLTAVIK.Helm.Core.Data.HelmData.GetInstance.GetConnStr()

            Try
                'OPEN THE DB CONNECTION
                dbConnection.Open()

                ' The log shows the gateway id only; both keys appear in AdvancedErrors if the
                ' call fails.
                SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGatewayProperty", String.Format("Executing stored procedure Billing_FormBasedPaymentGatewayPropertyGet with parameters - FormPasedPaymentGatewayId {0}", FormBasedPaymentGatewayId_param))

                'CALL THE STORED PROC
                Dim ExecCode As Integer
                ' The wrapper fills dbReader with the selected rows, filtered by the gateway id
                ' together with the property name.
                ExecCode = BillingDB.Billing_FormBasedPaymentGatewayPropertyGet(dbConnection,
                                                                        FormBasedPaymentGatewayId_param,
                                                                        PropertyName,
                                                                        dbReader)

                'CHECK IF SUCCESSFUL
                If ExecCode = 0 Then
                    'SERIALIZE DATA
                    'READ ONLY 1 RECORD (THERE CAN ONLY BE ONE)
                    If dbReader.Read() Then

                        ' Columns are read by name, so their order in the procedure's result set
                        ' does not matter.
                        Dim tmpFormBasedPaymentGatewayId As Integer = CType(dbReader("FormBasedPaymentGatewayId"), Integer)
                        Dim tmpPropertyName As String = CType(dbReader("PropertyName"), String)
                        Dim tmpFriendlyName As String = CType(dbReader("FriendlyName"), String)
                        ' PropertyType is stored as a single byte and converted to the enum when
                        ' the object is built below; for example, a stored 2 becomes the enum
                        ' member whose underlying value is 2.
                        Dim tmpPropertyType As Byte = CType(dbReader("PropertyType"), Byte)
                        Dim tmpDataType As String = CType(dbReader("DataType"), String)
                        Dim tmpRegularExpression As String = CType(dbReader("RegularExpression"), String)
                        Dim tmpMinimumValue As Integer = CType(dbReader("MinimumValue"), Integer)
                        Dim tmpMaximumValue As Integer = CType(dbReader("MaximumValue"), Integer)
                        Dim tmpDefaultValue As String = CType(dbReader("DefaultValue"), String)
                        Dim tmpRequired As Boolean = CType(dbReader("Required"), Boolean)
                        Dim tmpDisplayOrder As Integer = CType(dbReader("DisplayOrder"), Integer)

                        ' Dates are stored as Int64 tick counts and rebuilt as UTC; for example,
                        ' 864,000,000,000 ticks is one day after DateTime.MinValue, because a tick
                        ' is 100 nanoseconds.
                        Dim tmpCreationDate = New DateTime(CType(dbReader("CreationDate"), Long), DateTimeKind.Utc)
                        Dim tmpLastModifiedDate = New DateTime(CType(dbReader("LastModifiedDate"), Long), DateTimeKind.Utc)

                        ' The caller's reference is overwritten only when a row was read; with no
                        ' row the argument keeps whatever it held on entry.
                        FormBasedPaymentGatewayPropertyRef = New FormBasedPaymentGatewayProperty(tmpFormBasedPaymentGatewayId, tmpPropertyName, tmpFriendlyName, CType(tmpPropertyType, FormBasedPaymentGatewayProperty.enumGatewayPropertyType), tmpDataType, tmpRegularExpression, tmpMinimumValue, tmpMaximumValue, tmpDefaultValue, tmpRequired, tmpDisplayOrder, tmpCreationDate, tmpLastModifiedDate)

                        ' Only the first row is read, and any further rows the procedure might
                        ' return are ignored.
                        dbReader.Close()
                    End If

                    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGatewayProperty", "The stored procedure Billing_FormBasedPaymentGatewayPropertyGet executed successfully.")
                    ' Success is reported whether or not a row was found, so callers must check
                    ' the reference itself to know whether the property exists.
                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_FormBasedPaymentGatewayPropertyGet")

                End If

            Catch sqlEx As SqlException
                'HANDLE EXCEPTION(S)...
                SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGatewayProperty", "The stored procedure Billing_FormBasedPaymentGatewayPropertyGet failed with the following exceptions...")

                result.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_FormBasedPaymentGatewayPropertyGet")

                Dim sqlErr As SqlError
                For Each sqlErr In sqlEx.Errors
                    SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGatewayProperty", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
                Next

                ' Both lookup keys go into AdvancedErrors so the failing request can be identified
                ' from the Result alone.
                result.AdvancedErrors = (String.Format("An exception occurred while attempting to retrieve FormBasedPaymentGatewayProperty (FormBasedPaymentGatewayId_param: {0} : PropertyName {1} : {2}", FormBasedPaymentGatewayId_param, PropertyName, sqlEx.StackTrace))
            Finally
                ' The reader is disposed before the connection is closed, the reverse of the order
                ' in which they were obtained.
                If Not dbReader Is Nothing Then
                    dbReader.Dispose()
                End If
                If dbConnection.State = ConnectionState.Open Then
                    dbConnection.Close()
                    dbConnection.Dispose()
                End If
            End Try

            Return result

        End Function      'GetFormBasedPaymentGatewayProperty

        '
        ' GetFormBasedPaymentGatewayProperties
        '

        Public Function GetFormBasedPaymentGatewayProperties(ByVal FormBasedPaymentGatewayId_param As Integer, ByRef FormBasedPaymentGatewayPropertiesRef As FormBasedPaymentGatewayPropertyCollection) As Result

            'DEFINE VARIABLES
            Dim result As New Result
            Dim dbConnection As New SqlConnection
            Dim dbReader As IDataReader = Nothing

            SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGatewayProperties", "Attempting to retrieve Orders from the database.")

            'SET CONNECTION STRING
            dbConnection.ConnectionString = SOLTAVIK.Helm.Core.Data.HelmData.GetInstance.GetConnStr()

            ' Only SqlException is handled; anything else leaves through the Finally block to the
            ' caller.
            Try
                'OPEN THE DB CONNECTION
                dbConnection.Open()

                SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGatewayProperties", String.Format("Executing stored procedure Billing_FormBasedPaymentGatewayPropertiesGet with FormBasedPaymentGatewayId_param {0}.", FormBasedPaymentGatewayId_param))

                'CALL THE STORED PROC
                Dim ExecCode As Integer
                ' Selects by gateway id only, so every property of that gateway comes back in one
                ' result set.
                ExecCode = BillingDB.Billing_FormBasedPaymentGatewayPropertiesGet(dbConnection, FormBasedPaymentGatewayId_param, dbReader)

                'CHECK IF SUCCESSFUL
                If ExecCode = 0 Then
                    'SERIALIZE DATA
                    While dbReader.Read

                        ' Same column mapping as GetFormBasedPaymentGatewayProperty; a change to
                        ' the columns or their types must be made in both methods.
                        Dim tmpFormBasedPaymentGatewayId As Integer = CType(dbReader("FormBasedPaymentGatewayId"), Integer)
                        Dim tmpPropertyName As String = CType(dbReader("PropertyName"), String)
                        Dim tmpFriendlyName As String = CType(dbReader("FriendlyName"), String)
                        ' Converted to the property's enum type when the object is built below,
                        ' just as in the single-item read.
                        Dim tmpPropertyType As Byte = CType(dbReader("PropertyType"), Byte)
                        Dim tmpDataType As String = CType(dbReader("DataType"), String)
                        Dim tmpRegularExpression As String = CType(dbReader("RegularExpression"), String)
                        Dim tmpMinimumValue As Integer = CType(dbReader("MinimumValue"), Integer)
                        Dim tmpMaximumValue As Integer = CType(dbReader("MaximumValue"), Integer)
                        Dim tmpDefaultValue As String = CType(dbReader("DefaultValue"), String)
                        Dim tmpRequired As Boolean = CType(dbReader("Required"), Boolean)
                        Dim tmpDisplayOrder As Integer = CType(dbReader("DisplayOrder"), Integer)
                        ' Tick counts are turned back into UTC DateTime values as in the
                        ' single-item read.
                        Dim tmpCreationDate = New DateTime(CType(dbReader("CreationDate"), Long), DateTimeKind.Utc)
                        Dim tmpLastModifiedDate = New DateTime(CType(dbReader("LastModifiedDate"), Long), DateTimeKind.Utc)

                        Dim FormBasedPaymentGatewayProperty As FormBasedPaymentGatewayProperty
                        ' A new object is built for each row, so no instance is shared between
                        ' items of the collection.
                        FormBasedPaymentGatewayProperty = New FormBasedPaymentGatewayProperty(tmpFormBasedPaymentGatewayId, tmpPropertyName, tmpFriendlyName, CType(tmpPropertyType, FormBasedPaymentGatewayProperty.enumGatewayPropertyType), tmpDataType, tmpRegularExpression, tmpMinimumValue, tmpMaximumValue, tmpDefaultValue, tmpRequired, tmpDisplayOrder, tmpCreationDate, tmpLastModifiedDate)

                        ' Rows are appended to the collection the caller passed in, which must
                        ' already exist. Existing items are not cleared, so calling twice with the
                        ' same collection yields each property twice.
                        FormBasedPaymentGatewayPropertiesRef.Add(FormBasedPaymentGatewayProperty)
                    End While

                    ' The reader is closed after every row has been consumed; a gateway with no
                    ' properties still reaches this point and reports Success with nothing added.
                    dbReader.Close()

                    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGatewayProperties", "The stored procedure FormBasedPaymentGatewayPropertiesGet executed successfully.")
                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=FormBasedPaymentGatewayPropertiesGet")

                End If

            Catch sqlEx As SqlException
                'HANDLE EXCEPTION(S)...
                SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGatewayProperties", "The stored procedure Billing_FormBasedPaymentGatewayPropertiesGet failed with the following exceptions...")

                ' The same generic error response is used here as in the single-item read,
                ' differing only in the procedure name.
                result.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_FormBasedPaymentGatewayPropertiesGet")

                Dim sqlErr As SqlError
                For Each sqlErr In sqlEx.Errors
                    SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetFormBasedPaymentGatewayProperties", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
                Next

                result.AdvancedErrors = (String.Format("An exception occurred while attempting to retrieve FormBasedPaymentGatewayProperties: {0}", sqlEx.StackTrace))
            Finally
                If Not dbReader Is Nothing Then
                    dbReader.Dispose()
                End If
                If dbConnection.State = ConnectionState.Open Then
                    dbConnection.Close()
                    dbConnection.Dispose()
                End If
            End Try

            ' On failure the collection may already hold rows that were read before the exception.
            Return result

        End Function      'GetFormBasedPaymentGatewayProperties

        '
        ' Save
        '

        Public Function Save(ByRef FormBasedPaymentGatewayPropertyRef As FormBasedPaymentGatewayProperty) As Result

            ' One Result serves both branches; when the object is neither new nor dirty, no
            ' database call is made and it is returned as constructed.
            Dim result As New Result
            Dim ReturnCode As Integer
            Dim ExecCode As Integer
            Dim dbConnection As New SqlConnection
            ' Collects a readable parameter list for the debug log only; it is never passed to the
            ' database.
            Dim m_strSaveParams As New StringBuilder

            SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save FormBasedPaymentGatewayProperty data to the database.")

            ' IsNew is tested first, so a new object that is also dirty still goes through the add
            ' procedure.
            If FormBasedPaymentGatewayPropertyRef.IsNew Then

                'SET CONNECTION STRING
                dbConnection.ConnectionString = SOLTAVIK.Helm.Core.Data.HelmData.GetInstance.GetConnStr()
                Try
                    'SET PARAMS
                    m_strSaveParams.AppendFormat("(@FormBasedPaymentGatewayId: {0}, @PropertyName {1} @FriendlyName {2}, @PropertyType {3}, @DataType {4}, @RegularExpression {5} ", _
                    FormBasedPaymentGatewayPropertyRef.FormBasedPaymentGatewayId, _
                    FormBasedPaymentGatewayPropertyRef.PropertyName, _
                    FormBasedPaymentGatewayPropertyRef.FriendlyName, _
                    FormBasedPaymentGatewayPropertyRef.PropertyType, _
                    FormBasedPaymentGatewayPropertyRef.DataType, _
                    FormBasedPaymentGatewayPropertyRef.RegularExpression, _
                    FormBasedPaymentGatewayPropertyRef.MinimumValue, _
                    FormBasedPaymentGatewayPropertyRef.MaximumValue, _
                    FormBasedPaymentGatewayPropertyRef.DefaultValue)
                    ' The creation date is logged as its raw tick count, the same value the add
                    ' procedure receives.
                    m_strSaveParams.AppendFormat("CreationDate: {0})", _
                    FormBasedPaymentGatewayPropertyRef.CreationDateUTC.Ticks)

                    'OPEN THE DB CONNECTION
                    dbConnection.Open()

                    ' The add sends CreationDateUTC ticks as its only date, passes DataType
                    ' through ToString() and takes the required flag from IsRequired.
                    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure Billing_FormBasedPaymentGatewayPropertyUpdate with parameters {0}.", m_strSaveParams.ToString()))

                    'CALL THE STORED PROC
                    ExecCode = BillingDB.Billing_FormBasedPaymentGatewayPropertyAdd(dbConnection, _
                                                                                     FormBasedPaymentGatewayPropertyRef.FormBasedPaymentGatewayId, _
                                                                                     FormBasedPaymentGatewayPropertyRef.PropertyName, _
                                                                                     FormBasedPaymentGatewayPropertyRef.FriendlyName, _
                                                                                     FormBasedPaymentGatewayPropertyRef.PropertyType,
                                                                                     FormBasedPaymentGatewayPropertyRef.DataType.ToString(),
                                                                                     FormBasedPaymentGatewayPropertyRef.RegularExpression,
                                                                                     FormBasedPaymentGatewayPropertyRef.MinimumValue,
                                                                                     FormBasedPaymentGatewayPropertyRef.MaximumValue,
                                                                                     FormBasedPaymentGatewayPropertyRef.DefaultValue,
                                                                                     FormBasedPaymentGatewayPropertyRef.IsRequired,
                                                                                     FormBasedPaymentGatewayPropertyRef.DisplayOrder,
                                                                                      FormBasedPaymentGatewayPropertyRef.CreationDateUTC.Ticks,
                                                                                      ReturnCode)

                    'CHECK IF SUCCESSFUL
                    If ExecCode = 0 Then
                        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_FormBasedPaymentGatewayPropertyAdd executed successfully.")
                        result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_FormBasedPaymentGatewayPropertyAdd")
                        ' The return code from the add procedure is copied into the Result for
                        ' callers to read. Both flags are then cleared, so a further Save with no
                        ' changes makes no database call.
                        result.SetInteger(ReturnCode)

                        'SET NOT NEW
                        FormBasedPaymentGatewayPropertyRef.IsNew = False
                        'SET NOT DIRTY
                        FormBasedPaymentGatewayPropertyRef.IsDirty = False

                    End If

                Catch sqlEx As SqlException
                    'HANDLE EXCEPTION(S)...
                    If sqlEx.Number = 2627 Then 'This is a duplicate key...
                        ' SQL Server raises error 2627 when a primary key or unique constraint is
                        ' violated. This case gets its own error type and no AdvancedErrors text.
                        SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Tried to add a duplicate formbasedpaymentgatewayproperty")
                        result.SetResponse(ResponseStatus.Error, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewayPropertyError", "storedprocedurename=Billing_FormBasedPaymentGatewayPropertyAdd")
                    Else
                        SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_FormBasedPaymentGatewayAdd failed with the following exceptions...")
                        ' Every other SQL error falls back to the generic error response, with the
                        ' details of each SqlError logged below.
                        result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_FormBasedPaymentGatewayAdd")

                        Dim sqlErr As SqlError
                        For Each sqlErr In sqlEx.Errors
                            SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
                        Next

                        ' Here both the exception message and the stack trace go into
                        ' AdvancedErrors.
                        result.AdvancedErrors = (String.Format("An exception occurred while attempting to add an FormBasedPaymentGateway: {0} :- {1}", sqlEx.Message, sqlEx.StackTrace))
                    End If
                Finally
                    ' Each branch has its own Try and Finally, and only one of them runs per call,
                    ' so the connection is cleaned up exactly once.
                    If dbConnection.State = ConnectionState.Open Then
                        dbConnection.Close()
                        dbConnection.Dispose()
                    End If
                End Try

            ElseIf FormBasedPaymentGatewayPropertyRef.IsDirty Then

                'SET CONNECTION STRING
                dbConnection.ConnectionString = SOLTAVIK.Helm.Core.Data.HelmData.GetInstance.GetConnStr()
                ' This branch runs only for an object that is not new and has IsDirty set.
                Try

                    'OPEN THE DB CONNECTION
                    dbConnection.Open()

                    ' The update sends both OriginalPropertyName and PropertyName, so a changed
                    ' name reaches the procedure together with the name it had before.
                    ' LastModifiedDateUTC ticks are sent in place of the creation date.
                    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure Billing_FormBasedPaymentGatewayPropertyUpdate with parameters {0}.", m_strSaveParams.ToString()))

                    'SET PARAMS
                    m_strSaveParams.AppendFormat("@FormBasedPaymentGatewayId: {0}, @OriginalPropertyName {1}, @PropertyName {2}, @FriendlyName {3}, @PropertyType {4}, @DataType {5}, @RegularExpression {6}, @MinimumValue {7}, @MaximumValue {8}, @DefaultValue {9}  ", _
                    FormBasedPaymentGatewayPropertyRef.FormBasedPaymentGatewayId, _
                    FormBasedPaymentGatewayPropertyRef.OriginalPropertyName, _
                    FormBasedPaymentGatewayPropertyRef.PropertyName, _
                    FormBasedPaymentGatewayPropertyRef.FriendlyName, _
                    FormBasedPaymentGatewayPropertyRef.PropertyType, _
                    FormBasedPaymentGatewayPropertyRef.DataType, _
                    FormBasedPaymentGatewayPropertyRef.RegularExpression, _
                    FormBasedPaymentGatewayPropertyRef.MinimumValue, _
                    FormBasedPaymentGatewayPropertyRef.MaximumValue, _
                    FormBasedPaymentGatewayPropertyRef.DefaultValue)

                    'CALL THE STORED PROC
                    ExecCode = BillingDB.Billing_FormBasedPaymentGatewayPropertyUpdate(dbConnection, _
                                                                                     FormBasedPaymentGatewayPropertyRef.FormBasedPaymentGatewayId, _
                                                                                     FormBasedPaymentGatewayPropertyRef.OriginalPropertyName, _
                                                                                     FormBasedPaymentGatewayPropertyRef.PropertyName, _
                                                                                     FormBasedPaymentGatewayPropertyRef.FriendlyName, _
                                                                                     FormBasedPaymentGatewayPropertyRef.PropertyType, _
                                                                                     FormBasedPaymentGatewayPropertyRef.DataType.ToString(), _
                                                                                     FormBasedPaymentGatewayPropertyRef.RegularExpression, _
                                                                                     FormBasedPaymentGatewayPropertyRef.MinimumValue,
                                                                                     FormBasedPaymentGatewayPropertyRef.MaximumValue,
                                                                                     FormBasedPaymentGatewayPropertyRef.DefaultValue,
                                                                                     FormBasedPaymentGatewayPropertyRef.IsRequired, _
                                                                                     FormBasedPaymentGatewayPropertyRef.DisplayOrder, _
                                                                                     FormBasedPaymentGatewayPropertyRef.LastModifiedDateUTC.Ticks, _
                                                                                     ReturnCode)

                    'CHECK IF SUCCESSFUL
                    If ExecCode = 0 Then
                        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_FormBasedPaymentGatewayPropertyUpdate executed successfully.")
                        ' Unlike the add branch, no integer is stored in the Result; the flags are
                        ' cleared just as after an add, leaving IsNew and IsDirty both False.
                        result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_FormBasedPaymentGatewayPropertyUpdate")

                        'SET NOT NEW
                        FormBasedPaymentGatewayPropertyRef.IsNew = False
                        'SET NOT DIRTY
                        FormBasedPaymentGatewayPropertyRef.IsDirty = False

                    End If

                Catch sqlEx As SqlException
                    'HANDLE EXCEPTION(S)...
                    If sqlEx.Number = 2627 Then 'This is a duplicate key...
                        ' A duplicate key during update is reported with the same error type as
                        ' during add, differing only in the procedure name.
                        SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Tried to add a duplicate formbasedpaymentgatewayproperty")
                        result.SetResponse(ResponseStatus.Error, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewayPropertyError", "storedprocedurename=Billing_FormBasedPaymentGatewayPropertyUpdate")
                    Else
                        SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_FormBasedPaymentGatewayUpdate failed with the following exceptions...")
                        ' Error details from each SqlError are logged below before AdvancedErrors
                        ' is filled.
                        result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_FormBasedPaymentGatewayUpdate")

                        Dim sqlErr As SqlError
                        For Each sqlErr In sqlEx.Errors
                            SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
                        Next

                        ' As in the add branch, both the message and the stack trace are kept.
                        result.AdvancedErrors = (String.Format("An exception occurred while attempting to update  FormBasedPaymentGatewayProperty: {0} :- {1}", sqlEx.Message, sqlEx.StackTrace))
                    End If
                Finally
                    ' Runs whether the update succeeded or threw, closing only a connection that
                    ' was opened.
                    If dbConnection.State = ConnectionState.Open Then
                        dbConnection.Close()
                        dbConnection.Dispose()
                    End If
                End Try

            End If

            ' Returns the Result from whichever branch ran, or the untouched one when nothing
            ' needed saving.
            Return result
        End Function      'Save

#End Region

#End Region

    End Class

End Namespace
