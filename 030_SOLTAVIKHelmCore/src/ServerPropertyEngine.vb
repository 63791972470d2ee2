Option Strict On
Option Explicit On 

Imports System.Text
Imports SOLTAVIK.Base
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics


''' <summary>
''' Handles the Server Property CRUD operations to 
''' the database.
''' </summary>
''' 
''' <remarks></remarks>
''' 
Friend NotInheritable Class ServerPropertyEngine

#Region "Private Declaration"
    'Static class name
    Private Const CLASS_NAME As String = "ServerPropertyEngine"

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Static constructor called before the first 
    ''' instance creation or any static members
    ''' are referenced.
    ''' </summary>
    ''' 
    ''' <remarks></remarks>
    Shared Sub New()

        ' A Shared constructor runs once per application domain, before the class is first used,
        ' so this line is written once rather than on every call.
        Log.Debug( _
            "SOLTAVIK.Helm.Core.dll", _
            CLASS_NAME, _
            "Constructor", _
            "Creating a new object instance.")

    End Sub

#End Region

#Region "Overloaded Friend Methods"

    ''' <summary>
    ''' Creates a new ServerProperty object and saves it to the database.
    ''' </summary>
    ''' 
    ''' <param name="PropertyName">Name of the Server Property.</param>
    ''' <param name="PropertyType">Server Property Type.</param>
    ''' <param name="PropertyValue">The Server Property value.</param>
    ''' <param name="ServerId">Id of the Server for which this Property is defined.</param>
    ''' <param name="ServerPropertyRef">The newly created Server Property is passed-in to the caller object.</param>
    ''' 
    ''' <returns>Result</returns>
    ''' 
    ''' <remarks>As a best practice and if exception is thrown, the method should still return a Result object.</remarks>
    Friend Shared Function Create(ByVal PropertyName As String, ByVal PropertyType As DataTypeEnum, ByVal PropertyValue As String, _
                                  ByVal ServerId As Integer, ByRef ServerPropertyRef As ServerProperty) As Result

        ' Starts as Nothing and is set either by Save or by the Catch, which takes every exception
        ' type, including non-SQL ones raised inside Save. IsNew is set to True before Save so
        ' that Save takes the insert branch.
        Dim rslt As Result = Nothing

        ' One timestamp feeds both dates, so a new record starts with CreationDate equal to
        ' LastModifiedDate.
        Dim dtNow As DateTime = DateTime.UtcNow

        'Log entry to method
        Log.Debug( _
            "SOLTAVIK.Helm.Core.dll", _
            CLASS_NAME, _
            "Create", _
            "Attempting to create a Server Property.")

        'Try to create a ServerProperty object
        Try

            'Create an instance of the data object
            ServerPropertyRef = New ServerProperty( _
                PropertyName, _
                PropertyType, _
                PropertyValue, _
                ServerId, _
                dtNow, _
                dtNow)

            'Set the IsNew flag
            ServerPropertyRef.IsNew = True

            'Save to database
            rslt = ServerPropertyRef.Save()


            If (rslt.Status = ResponseStatus.Success) Then

                Log.Debug( _
                    "SOLTAVIK.Helm.Core.dll", _
                    CLASS_NAME, _
                    "Create", _
                    String.Format _
                        ("Successfully created Server Property (Name: {0}, Server Id: {1}).", _
                        ServerPropertyRef.Name, _
                        ServerPropertyRef.ServerId))

            Else

                Log.Debug( _
                    "SOLTAVIK.Helm.Core.dll", _
                    CLASS_NAME, _
                    "Create", _
                    String.Format _
                        ("Failed to create Server Property (Name: {0}, Server Id: {1}).", _
                        PropertyName, _
                        ServerId))
            End If

        Catch ex As Exception

            ' ServerPropertyRef may already hold the new object here, with IsNew still True, so a
            ' failed create still hands the unsaved object back to the caller.
            Log.Error( _
                "SOLTAVIK.Helm.Core.dll", _
                CLASS_NAME, _
                "Create", _
                String.Format _
                    ("The exception {0} occurred while attempting to create a Server Property.", _
                    ex.Message))

            rslt = New Result()
            rslt.SetResponse(ResponseStatus.Error, _
                ResponseMessagesEnum.GenericError, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic")

            ' AdvancedErrors carries the stack trace; the exception message goes only to the log.
            rslt.AdvancedErrors = String.Format _
                ("The following exception occurred while attempting to create a Server Property: {0}.", _
                ex.StackTrace)

        End Try

        Return rslt

    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''READ (SELECT)''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    ''' <summary>
    ''' Retrieves a Server Property from the database.
    ''' </summary>
    ''' 
    ''' <param name="PropertyName">Name of the Server Property to retrieve.</param>
    ''' <param name="ServerId">The Id of the Server who has the Server Property.</param>
    ''' <param name="ServerPropertyRef">A ServerProperty object from data retrieved from database.</param>
    ''' 
    ''' <returns>Result</returns>
    ''' 
    ''' <remarks>As a best practice and if exception is thrown, the method should still return a Result object.</remarks>
    Friend Shared Function GetProperty(ByVal PropertyName As String, ByVal ServerId As Integer, _
                                       ByRef ServerPropertyRef As ServerProperty) As Result

        ' The connection and reader are declared outside the Try so that Finally can reach them
        ' whichever step fails.
        Dim rslt As New Result()

        'Instantiate a new connection to the database
        Dim cn As New SqlClient.SqlConnection()

        'Initialize a DataReader object
        Dim rd As IDataReader = Nothing

        'Log entry to method
        Log.Debug( _
            "SOLTAVIK.Helm.Core.dll", _
            CLASS_NAME, _
            "GetProperty", _
            "Attempting to retrieve a Server Property from the database.")

        'Set the connection string
        cn.ConnectionString = Data.HelmData.GetInstance.GetConnStr

        ' Only SqlException is caught. A cast failure while reading a row, such as a DBNull column
        ' or a PropertyType above 255, reaches the caller after Finally has run.
        Try

            'Open the connection
            cn.Open()

            Log.Debug( _
                "SOLTAVIK.Helm.Core.dll", _
                CLASS_NAME, _
                "GetProperty", _
                String.Format _
                    ("Executing stored procedure ServerPropertyGet with parameters (@PropertyName: {0}, @ServerId: {1}).", _
                    PropertyName, _
                    ServerId))

            'Declare a variable to hold the value returned by the stored procedure.
            Dim proc_value As Integer = Helm4DB.ServerPropertyGet(cn, PropertyName, ServerId, rd)

            ' Zero is the success code returned by the Helm4DB calls, and the reader is only read
            ' on that path.
            If proc_value = 0 Then

                'Declare actual local variables
                Dim propertyname_ As String = Nothing
                Dim propertytype_ As Byte = Nothing
                Dim propertyvalue_ As String = Nothing
                Dim serverid_ As Integer = Nothing
                Dim creationdate_ As DateTime = Nothing
                Dim lastmodifieddate_ As DateTime = Nothing

                ' When the procedure returns no row, ServerPropertyRef is left exactly as the
                ' caller passed it and the Result is still set to Success, so callers must test
                ' the reference, not the status, to detect a missing property.
                If rd.Read Then

                    'Retrieve the return values
                    propertyname_ = CType(rd.Item("PropertyName"), String)
                    ' PropertyType is held as a byte, so the enum value written by Save must stay
                    ' within 0 to 255 or this conversion overflows.
                    propertytype_ = CType(rd.Item("PropertyType"), Byte)
                    propertyvalue_ = CType(rd.Item("PropertyValue"), String)
                    serverid_ = CType(rd.Item("ServerId"), Integer)
                    ' Dates are stored as DateTime ticks and rebuilt as UTC; for example
                    ' 621355968000000000 ticks gives 1970-01-01 00:00:00 UTC.
                    creationdate_ = New DateTime(CType(rd.Item("CreationDate"), Long), DateTimeKind.Utc)
                    lastmodifieddate_ = New DateTime(CType(rd.Item("LastModifiedDate"), Long), DateTimeKind.Utc)

                    ' The object is built only after every column has been read, so a failed
                    ' conversion leaves ServerPropertyRef unchanged.
                    ServerPropertyRef = New ServerProperty( _
                        propertyname_, _
                        CType(propertytype_, DataTypeEnum), _
                        propertyvalue_, _
                        serverid_, _
                        creationdate_, _
                        lastmodifieddate_)

                    'Close the IDataReader
                    rd.Close()

                End If

                Log.Debug( _
                    "SOLTAVIK.Helm.Core.dll", _
                    CLASS_NAME, _
                    "GetProperty", _
                    "The stored procedure ServerPropertyGet executed successfully.")

                'Success
                rslt.SetResponse(ResponseStatus.Success, ResponseMessagesEnum.LogicSuccess, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=ServerPropertyGet")

            Else

                ' A non-zero return code is only logged; no response is set, so the caller
                ' receives the Result in the state New Result() gave it.
                Log.Debug( _
                    "SOLTAVIK.Helm.Core.dll", _
                    CLASS_NAME, _
                    "GetProperty", _
                    String.Format("The stored procedure ServerPropertyGet returned with an error condition {0}.", _
                    proc_value))

            End If

        Catch ex As SqlClient.SqlException

            Log.Error( _
                "SOLTAVIK.Helm.Core.dll", _
                CLASS_NAME, _
                "GetProperty", _
                "The stored procedure ServerPropertyGet failed with the following exceptions...")

            'Log an error
            rslt.SetResponse(ResponseStatus.Error, ResponseMessagesEnum.LogicFailure, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                "storedprocedurename=ServerPropertyGet")

            ' One SqlException can carry several SqlError entries, and each one gets its own log
            ' line.
            For Each sqle As SqlClient.SqlError In ex.Errors
                Log.Error( _
                    "SOLTAVIK.Helm.Core.dll", _
                    CLASS_NAME, _
                    "GetProperty", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                    sqle.Procedure, sqle.Number, sqle.Message))
            Next

            rslt.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Server Property: {0}", ex.StackTrace)

        Finally

            'Close the reader, if it was ever instantiated.
            If Not rd Is Nothing Then rd.Dispose()

            'Close connection.
            If cn.State = ConnectionState.Open Then
                cn.Close()
                cn.Dispose()
            End If

        End Try

        Return rslt

    End Function

    ''' <summary>
    ''' Retrieves the Server Properties from the database for the specified 
    ''' Server Id.
    ''' </summary>
    ''' 
    ''' <param name="ServerId">The Id of the Server whose Server Properties need to be retrieved.</param>
    ''' <param name="ServerPropertiesRef">The collection of Server Properties that is returned by this method.</param>
    ''' 
    ''' <returns>Result</returns>
    ''' 
    ''' <remarks>As a best practice and if exception is thrown, the method should still return a Result object.</remarks>
    Friend Shared Function GetProperties(ByVal ServerId As Integer, ByRef ServerPropertiesRef As ServerPropertyCollection) As Result

        Dim rslt As New Result()

        'Instantiate a new connection to the database
        Dim cn As New SqlClient.SqlConnection()

        'Initialize a DataReader object
        Dim rd As IDataReader = Nothing

        Dim proc_value As Integer

        Dim sp As ServerProperty = Nothing

        'Log entry to method
        Log.Debug( _
            "SOLTAVIK.Helm.Core.dll", _
            CLASS_NAME, _
            "GetProperties", _
            "Attempting to retrieve Server Properties from the database.")

        'Set the connection string
        cn.ConnectionString = Data.HelmData.GetInstance().GetConnStr

        Try

            'Open the connection
            cn.Open()

            Log.Debug( _
                "SOLTAVIK.Helm.Core.dll", _
                CLASS_NAME, _
                "GetProperties", _
                String.Format _
                    ("Executing stored procedure ServerPropertiesGet with parameters (@ServerId: {0}).", _
                    ServerId))

            'Hold the value returned by the stored procedure.
            proc_value = Helm4DB.ServerPropertiesGet(cn, ServerId, rd)

            ' On a non-zero return code nothing is added to the collection and only a log line is
            ' written.
            If proc_value = 0 Then

                'Declare actual local variables
                Dim propertyname_ As String
                Dim propertytype_ As Byte
                Dim propertyvalue_ As String
                Dim serverid_ As Integer
                Dim creationdate_ As DateTime
                Dim lastmodifieddate_ As DateTime

                'Retrieve the return values
                While rd.Read

                    propertyname_ = CType(rd.Item("PropertyName"), String)
                    ' The same 0 to 255 limit applies here; a row that fails to convert ends the
                    ' whole read, and rows already added stay in the collection.
                    propertytype_ = CType(rd.Item("PropertyType"), Byte)
                    propertyvalue_ = CType(rd.Item("PropertyValue"), String)
                    serverid_ = CType(rd.Item("ServerId"), Integer)
                    ' Ticks are rebuilt as UTC, matching the Ticks values Save writes.
                    creationdate_ = New DateTime(CType(rd.Item("CreationDate"), Long), DateTimeKind.Utc)
                    lastmodifieddate_ = New DateTime(CType(rd.Item("LastModifiedDate"), Long), DateTimeKind.Utc)

                    sp = New ServerProperty( _
                        propertyname_, _
                        CType(propertytype_, DataTypeEnum), _
                        propertyvalue_, _
                        serverid_, _
                        creationdate_, _
                        lastmodifieddate_)

                    ' Rows are appended to whatever ServerPropertiesRef already holds and the
                    ' collection is never cleared here. It must be non-Nothing before the call, or
                    ' Add throws a NullReferenceException that the SqlException handler below does
                    ' not catch.
                    ServerPropertiesRef.Add(sp)

                End While

                'Close the IDataReader
                rd.Close()

                Log.Debug( _
                    "SOLTAVIK.Helm.Core.dll", _
                    CLASS_NAME, _
                    "GetProperties", _
                    "The stored procedure ServerPropertiesGet executed successfully.")

                'Success
                rslt.SetResponse(ResponseStatus.Success, ResponseMessagesEnum.LogicSuccess, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=ServerPropertiesGet")

            Else

                ' As in GetProperty, the Result is returned without a response set on this path.
                Log.Debug( _
                    "SOLTAVIK.Helm.Core.dll", _
                    CLASS_NAME, _
                    "GetProperties", _
                    String.Format _
                        ("The stored procedure ServerPropertiesGet returned with an error condition {0}.", _
                        proc_value))

            End If

        Catch ex As SqlClient.SqlException

            Log.Error( _
                "SOLTAVIK.Helm.Core.dll", _
                CLASS_NAME, _
                "GetProperties", _
                "The stored procedure ServerPropertiesGet failed with the following exceptions...")

            'Log an error
            rslt.SetResponse(ResponseStatus.Error, ResponseMessagesEnum.LogicFailure, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                "storedprocedurename=ServerPropertiesGet")

            For Each sqle As SqlClient.SqlError In ex.Errors
                Log.Error( _
                    "SOLTAVIK.Helm.Core.dll", _
                    CLASS_NAME, _
                    "GetProperties", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                    sqle.Procedure, sqle.Number, sqle.Message))
            Next

            rslt.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve the Server Properties for Server Id {0}: {1}", ServerId, ex.StackTrace)

        Finally

            'Close the reader, if it was ever instantiated.
            If Not rd Is Nothing Then rd.Dispose()

            'Close connection.
            If cn.State = ConnectionState.Open Then
                cn.Close()
                cn.Dispose()
            End If

        End Try

        Return rslt

    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''CREATE (INSERT) & UPDATE'''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    ''' <summary>
    ''' Saves the passed-in ServerProperty object to the database.
    ''' </summary>
    ''' 
    ''' <param name="ServerPropertyRef">The Server Property object passed-by-reference to this method.</param>
    ''' 
    ''' <returns>Result</returns>
    ''' 
    ''' <remarks>As a best practice and if exception is thrown, the method should still return a Result object.</remarks>
    Friend Shared Function Save(ByRef ServerPropertyRef As ServerProperty) As Result

        ' Inserts when IsNew is set, otherwise updates when IsDirty is set. When neither flag is
        ' set no database call is made and the Result is returned in the state New Result() gave
        ' it.
        Dim rslt As New Result()

        'Instantiate a new connection to the database
        Dim cn As New SqlClient.SqlConnection()

        ' The builder only produces debug log text; the procedure receives its parameters
        ' separately.
        Dim sb As New StringBuilder

        Dim serverpropertyid As Integer


        'Log entry to method
        Log.Debug( _
            "SOLTAVIK.Helm.Core.dll", _
            CLASS_NAME, _
            "Save", _
            "Attempting to save Server Property data to the database.")

        'If new, then insert the record
        If ServerPropertyRef.IsNew Then

            'Set the connection string
            cn.ConnectionString = Data.HelmData.GetInstance.GetConnStr

            Try

                'Create the SQL query string for logging purposes
                sb.AppendFormat("(@PropertyName: {0}, @ServerId: {1}, ", _
                    ServerPropertyRef.Name, ServerPropertyRef.ServerId)
                ' Type is sent as an Integer but GetProperty reads it back as a Byte, so only
                ' values 0 to 255 survive a save and reload.
                sb.AppendFormat("@PropertyType: {0}, @PropertyValue: {1}, ", _
                    ServerPropertyRef.Type, ServerPropertyRef.Value)
                ' The creation date is written as ticks, the Long that the read methods expect;
                ' for example 2000-01-01 00:00 UTC is 630822816000000000 ticks.
                sb.AppendFormat("@CreationDate: {0})", _
                    ServerPropertyRef.CreationDateUTC.Ticks)

                'Open the connection
                cn.Open()

                Log.Debug( _
                    "SOLTAVIK.Helm.Core.dll", _
                    CLASS_NAME, _
                    "Save", _
                    "Executing stored procedure ServerPropertyAdd " & _
                    String.Format("with parameters {0}.", sb.ToString()))

                'Declare a variable to hold the value returned by the stored procedure.
                Dim proc_value As Integer = Helm4DB.ServerPropertyAdd( _
                    cn, ServerPropertyRef.Name, ServerPropertyRef.ServerId, _
                    CType(ServerPropertyRef.Type, Integer), _
                    ServerPropertyRef.Value, ServerPropertyRef.CreationDateUTC.Ticks, _
                    serverpropertyid)

                ' The flags are cleared only on a zero return code. On failure IsNew stays True,
                ' so a later Save retries the insert.
                If (proc_value = 0) Then

                    Log.Debug( _
                        "SOLTAVIK.Helm.Core.dll", _
                        CLASS_NAME, _
                        "Save", _
                        "The stored procedure ServerPropertyAdd executed successfully.")

                    ' SetString hands the object's Key back to the caller together with the
                    ' status.
                    rslt.SetResponse( _
                        ResponseStatus.Success, _
                        ResponseMessagesEnum.LogicSuccess, _
                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                        "storedprocedurename=ServerPropertyAdd")

                    'Set the Name which will be the Key to this object (for no-DB development).
                    rslt.SetString(ServerPropertyRef.Key)

                    'Set new and dirty flags to false
                    ServerPropertyRef.IsNew = False
                    ServerPropertyRef.IsDirty = False

                Else

                    ' As with the read methods, a non-zero code sets no response on the Result.
                    Log.Debug( _
                        "SOLTAVIK.Helm.Core.dll", _
                        CLASS_NAME, _
                        "Save", _
                        "The stored procedure ServerPropertyAdd returned with an error condition " & _
                        proc_value)

                End If

            Catch ex As SqlClient.SqlException

                Log.Error( _
                    "SOLTAVIK.Helm.Core.dll", _
                    CLASS_NAME, _
                    "Save", _
                    "The stored procedure ServerPropertyAdd failed " & _
                    "with the following exceptions...")

                'Log an error
                rslt.SetResponse( _
                    ResponseStatus.Error, _
                    ResponseMessagesEnum.LogicFailure, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=ServerPropertyAdd")

                For Each sqle As SqlClient.SqlError In ex.Errors
                    Log.Error( _
                        "SOLTAVIK.Helm.Core.dll", _
                        CLASS_NAME, _
                        "Save", _
                        String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                        sqle.Procedure, sqle.Number, sqle.Message))
                Next

                rslt.AdvancedErrors = String.Format("An exception occurred while attempting to add a Server Property: {0}", ex.StackTrace)

            Finally

                'Close connection.
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                    cn.Dispose()
                End If

            End Try

            'Else update the record, if dirty
        ElseIf ServerPropertyRef.IsDirty Then

            'Set the connection string
            cn.ConnectionString = Data.HelmData.GetInstance.GetConnStr

            Try

                'Create the SQL query string for logging purposes
                sb.AppendFormat("(@PropertyName: {0}, @ServerId: {1}, ", _
                    ServerPropertyRef.Name, ServerPropertyRef.ServerId)
                sb.AppendFormat("@PropertyType: {0}, @PropertyValue: {1}, ", _
                    ServerPropertyRef.Type, ServerPropertyRef.Value)
                ' LastModifiedDateUTC is sent as it stands; Save does not refresh it, so the
                ' caller must set it before saving a change.
                sb.AppendFormat("@LastModifiedDate: {0})", _
                    ServerPropertyRef.LastModifiedDateUTC.Ticks)

                'Open the connection
                cn.Open()

                Log.Debug( _
                    "SOLTAVIK.Helm.Core.dll", _
                    CLASS_NAME, _
                    "Save", _
                    "Executing stored procedure ServerPropertyUpdate " & _
                    String.Format("with parameters {0}.", sb.ToString()))

                'Declare a variable to hold the value returned by the stored procedure.
                Dim proc_value As Integer = Helm4DB.ServerPropertyUpdate( _
                    cn, ServerPropertyRef.Name, ServerPropertyRef.ServerId, _
                    CType(ServerPropertyRef.Type, Integer), _
                    ServerPropertyRef.Value, ServerPropertyRef.LastModifiedDateUTC.Ticks, _
                    serverpropertyid)

                If proc_value = 0 Then

                    Log.Debug( _
                        "SOLTAVIK.Helm.Core.dll", _
                        CLASS_NAME, _
                        "Save", _
                        "The stored procedure ServerPropertyUpdate executed successfully.")

                    rslt.SetResponse( _
                        ResponseStatus.Success, _
                        ResponseMessagesEnum.LogicSuccess, _
                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                        "storedprocedurename=ServerPropertyUpdate")

                    'Set the Name which will be the Key to this object (for no-DB development).
                    rslt.SetString(ServerPropertyRef.Key)

                    'Set new and dirty flags to false
                    ServerPropertyRef.IsNew = False
                    ' On failure IsDirty stays True, so a later Save retries the update.
                    ServerPropertyRef.IsDirty = False

                Else

                    Log.Debug( _
                        "SOLTAVIK.Helm.Core.dll", _
                        CLASS_NAME, _
                        "Save", _
                        "The stored procedure ServerPropertyUpdate returned with an error condition " & _
                        proc_value)

                End If

            Catch ex As SqlClient.SqlException

                Log.Error( _
                    "SOLTAVIK.Helm.Core.dll", _
                    CLASS_NAME, _
                    "Save", _
                    "The stored procedure ServerPropertyUpdate " & _
                    "failed with the following exceptions...")

                'Log an error
                rslt.SetResponse( _
                    ResponseStatus.Error, _
                    ResponseMessagesEnum.LogicFailure, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=ServerPropertyUpdate")

                For Each sqle As SqlClient.SqlError In ex.Errors
                    Log.Error( _
                        "SOLTAVIK.Helm.Core.dll", _
                        CLASS_NAME, _
                        "Save", _
                        String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                        sqle.Procedure, sqle.Number, sqle.Message))
                Next

                rslt.AdvancedErrors = String.Format("An exception occurred while attempting to update a Server Property: {0}", ex.StackTrace)

            Finally

                'Close connection.
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                    cn.Dispose()
                End If

            End Try

        End If

        Return rslt

    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''DELETE (DELETE/UPDATE)'''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    ''' <summary>
    ''' Deletes the passed-in ServerProperty object from the database.
    ''' </summary>
    ''' 
    ''' <param name="ServerPropertyRef">The Server Property object to be deleted.</param>
    ''' 
    ''' <returns>Result</returns>
    ''' 
    ''' <remarks>As a best practice and if exception is thrown, the method should still return a Result object.</remarks>
    Friend Shared Function Delete(ByRef ServerPropertyRef As ServerProperty) As Result

        ' ServerPropertyRef is only read here; its IsNew and IsDirty flags are left as they were
        ' after the delete.
        Dim rslt As New Result()

        'Instantiate a new connection to the database
        Dim cn As New SqlClient.SqlConnection()
        Dim serverpropertyid As Integer

        'Log entry to method
        Log.Debug( _
            "SOLTAVIK.Helm.Core.dll", _
            CLASS_NAME, _
            "Delete", _
            "Attempting to delete a Server Property from the database.")

        'Set the connection string
        cn.ConnectionString = Data.HelmData.GetInstance.GetConnStr

        Try

            'Open the connection
            cn.Open()

            Log.Debug( _
                "SOLTAVIK.Helm.Core.dll", _
                CLASS_NAME, _
                "Delete", _
                String.Format _
                    ("Executing stored procedure ServerPropertyDelete with parameters (@PropertyName: {0}, @ServerId: {1}).", _
                    ServerPropertyRef.Name, _
                    ServerPropertyRef.ServerId))

            ' The row is chosen by Name and ServerId alone; Type and Value play no part.
            Dim proc_value As Integer = Helm4DB.ServerPropertyDelete( _
                cn, ServerPropertyRef.Name, ServerPropertyRef.ServerId, serverpropertyid)

            If proc_value = 0 Then

                Log.Debug( _
                    "SOLTAVIK.Helm.Core.dll", _
                    CLASS_NAME, _
                    "Delete", _
                    "The stored procedure ServerPropertyDelete executed successfully.")

                rslt.SetResponse( _
                    ResponseStatus.Success, _
                    ResponseMessagesEnum.LogicSuccess, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=ServerPropertyDelete")

                'Set the Name which will be the Key to this object (for no-DB development).
                rslt.SetString(ServerPropertyRef.Key)

            Else

                ' A non-zero code sets no response, so the caller receives the Result in the state
                ' New Result() gave it.
                Log.Debug( _
                    "SOLTAVIK.Helm.Core.dll", _
                    CLASS_NAME, _
                    "Delete", _
                    "The stored procedure ServerPropertyDelete returned with an error condition " & _
                    proc_value)

            End If

        Catch ex As SqlClient.SqlException

            Log.Error( _
                "SOLTAVIK.Helm.Core.dll", _
                CLASS_NAME, _
                "Delete", _
                "The stored procedure ServerPropertyDelete " & _
                "failed with the following exceptions...")

            'Log an error
            rslt.SetResponse( _
                ResponseStatus.Error, _
                ResponseMessagesEnum.LogicFailure, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                "storedprocedurename=ServerPropertyDelete")

            For Each sqle As SqlClient.SqlError In ex.Errors
                Log.Error( _
                    "SOLTAVIK.Helm.Core.dll", _
                    CLASS_NAME, _
                    "Delete", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                    sqle.Procedure, sqle.Number, sqle.Message))
            Next

            rslt.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Server Property: {0}", ex.StackTrace)

        Finally

            'Close connection.
            If cn.State = ConnectionState.Open Then
                cn.Close()
                cn.Dispose()
            End If

        End Try

        Return rslt

    End Function

#End Region

End Class 'class: ServerPropertyEngine
