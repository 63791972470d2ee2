' Reads, adds and deletes server extension method records through stored procedures wrapped by
' Helm4DB, and builds ServerExtensionMethod objects from the returned rows. Create builds a new
' object stamped with one UTC time for both dates, marks it new and calls the object's own Save.
' The engine's Save writes only when that flag is set, and clears it afterwards. Each database
' method opens its own SqlConnection from the HelmData connection string. A zero return code
' becomes a success Result, and a SqlException becomes a failure Result with every SQL error
' logged. Dates travel to and from the database as tick counts.
Imports System.Data.SqlClient
Imports SOLTAVIK.Helm.Diagnostics.Log
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Security.Audit

''' <summary>
''' A single shared instance is reached through GetInstance, and the private constructor keeps
''' callers from creating others.
''' </summary>
Friend NotInheritable Class ServerExtensionMethodEngine
#Region "Constructors"
    Private Shared _engine As ServerExtensionMethodEngine
    Private Const ClassName = "ServerExtensionMethodEngine"

    Private Sub New()
        [Debug]("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

    ''' <summary>
    ''' Returns the shared engine, creating it on the first call; later calls return that same
    ''' object.
    ''' </summary>
    Friend Shared Function GetInstance() As ServerExtensionMethodEngine
        If _engine Is Nothing Then _engine = New ServerExtensionMethodEngine()
        Return _engine
    End Function
#End Region

#Region "CRUD Methods"
    ''' <summary>
    ''' Builds a new method object into ServerExtensionMethodRef and persists it through the
    ''' object's Save, returning that Result. The caller's reference is set before saving, so it
    ''' holds the new object even when the save fails. Any exception, not only SQL ones, becomes a
    ''' failure Result with code 1 and the stack trace in AdvancedErrors.
    ''' </summary>
    Friend Function Create(ByVal ServerExtensionGuid As Guid, ByVal Version As String, ByVal ServerId As Integer, ByVal ProviderMethodId As Integer, ByVal ProviderMethodName As String, ByVal FriendlyName As String, ByVal IsReadOnly As Boolean, ByRef ServerExtensionMethodRef As ServerExtensionMethod) As Result
        Dim methodResult As Result = Nothing
        ' One timestamp is used for both the creation and last-modified dates, so a freshly
        ' created method has equal dates.
        Dim [when] As DateTime = DateTime.UtcNow

        [Debug]("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Server Extension Method.")

        Try
            'Create a new instance of the ServerExtensionMethod object.
            ServerExtensionMethodRef = New ServerExtensionMethod(ServerExtensionGuid, Version, ServerId, ProviderMethodId, ProviderMethodName, FriendlyName, IsReadOnly, [when], [when])
            'The call to Save has to fire up some logic in regards to committing the Global ServerExtensionMethod to the database.
            ServerExtensionMethodRef.IsNew = True

            ' The Result of the object's Save is passed back unchanged; its status only decides
            ' which debug message is logged.
            methodResult = ServerExtensionMethodRef.Save()

            If methodResult.Status = ResponseStatus.Success Then
                [Debug]("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Server Extension Method (Extension Guid: {0}, Version: {1}, Server Id: {2}, Provider Method Id: {3}).", ServerExtensionMethodRef.ModuleGuid.ToString().ToUpper(), ServerExtensionMethodRef.Version, ServerExtensionMethodRef.ServerId, ServerExtensionMethodRef.MethodId))
            Else
                [Debug]("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Server Extension Method (Extension Guid: {0}, Version: {1}, Server Id: {2}).", ServerExtensionGuid, Version, ServerId))
            End If
        Catch ex As Exception
            [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Server Extension Method.", ex.Message))
            ' Set the response.
            methodResult = New Result()
            ' Code 1 marks an unexpected exception; the database methods below use 2 for success
            ' and 3 for a SQL failure.
            methodResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            methodResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Server Extension Method: {0}.", ex.StackTrace)
        End Try

        Return methodResult
    End Function

    ''' <summary>
    ''' Looks up one method by extension GUID, version, server id and provider method id. When a row
    ''' comes back, it sets ServerExtensionMethodRef to a new object built from that row. With no
    ''' matching row the reference is left as passed in, yet the Result still reports success, so
    ''' callers need to check the reference as well as the status.
    ''' </summary>
    Friend Function GetMethod(ByVal ExtensionGuid As Guid, ByVal ExtensionVersion As String, ByVal ServerId As Integer, ByVal ProviderMethodId As Integer, ByRef ServerExtensionMethodRef As ServerExtensionMethod) As Result
        Dim methodResult As New Result()
        Dim connection As New SqlConnection()
        Dim reader As IDataReader = Nothing

        [Debug]("SOLTAVIK.Helm.Core.dll", ClassName, "GetMethod", "Attempting to retrieve a Server Extension Method from the database.")

        ' The connection string is read before the Try, so a failure here reaches the caller as an
        ' exception rather than as a Result.
        connection.ConnectionString = SOLTAVIK.Helm.Core.Data.HelmData.GetInstance().GetConnStr()

        Try
            connection.Open()

            [Debug]("SOLTAVIK.Helm.Core.dll", ClassName, "GetMethod", String.Format("Executing stored procedure ServerExtensionMethodGet with parameters (@ExtensionGuid: {0}, Version: {1}, Server Id: {2}, ProviderMethodId: {3}).", ExtensionGuid.ToString(), ExtensionVersion, ServerId, ProviderMethodId))

            ' The wrapper fills reader by reference; the reader is read only when the return code
            ' is 0.
            Dim resultCode As Integer = Helm4DB.ServerExtensionMethodGet(connection, ExtensionGuid, ExtensionVersion, ServerId, ProviderMethodId, reader)

            ' A nonzero return code leaves methodResult as newly constructed, with no response
            ' set.
            If resultCode = 0 Then
                If reader.Read Then
                    ' CreationDate and LastModifiedDate are stored as tick counts and rebuilt as
                    ' UTC values; each tick is 100 nanoseconds, so 10,000,000 ticks is one second
                    ' past DateTime.MinValue. A CType cast throws if its column holds DBNull, and
                    ' that exception is not caught here.
                    ServerExtensionMethodRef = New ServerExtensionMethod(CType(reader("ExtensionGuid"), Guid), CType(reader("Version"), String), CType(reader("ServerId"), Integer), CType(reader("ProviderMethodId"), Integer), CType(reader("MethodName"), String), CType(reader("FriendlyName"), String), CType(reader("IsReadOnly"), Boolean), New DateTime(CType(reader("CreationDate"), Long), DateTimeKind.Utc), New DateTime(CType(reader("LastModifiedDate"), Long), DateTimeKind.Utc))
                    reader.Close()
                End If

                [Debug]("SOLTAVIK.Helm.Core.dll", ClassName, "GetMethod", "The stored procedure ServerExtensionMethodGet executed successfully.")

                ' Code 2 with the procedure name marks success, in the same pattern every database
                ' method here uses.
                methodResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServerExtensionMethodGet")
            End If
        Catch ex As SqlException
            [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "GetMethod", "The stored procedure ServerExtensionMethodsGet failed with the following exceptions...")
            methodResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServerExtensionMethodGet")

            ' Each error inside the SqlException is logged on its own line, since one call can
            ' raise several.
            For Each sqlError As SqlError In ex.Errors
                [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "GetMethod", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next
            methodResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Server Extension Method: {0}", ex.StackTrace)
        Finally
            ' Finally disposes the reader and closes the connection whether the call succeeded,
            ' failed or threw.
            If reader IsNot Nothing Then reader.Dispose()
            If connection.State = ConnectionState.Open Then
                connection.Close()
                connection.Dispose()
            End If
        End Try

        Return methodResult
    End Function

    ''' <summary>
    ''' Appends one ServerExtensionMethod per returned row to the collection passed in. The
    ''' collection must already exist, because Add is called on it, and it is not cleared first, so
    ''' new rows join any items it already holds. Zero rows still yields success with the collection
    ''' unchanged.
    ''' </summary>
    Friend Function GetMethods(ByVal ExtensionGuid As Guid, ByVal ExtensionVersion As String, ByVal ServerId As Integer, ByRef ServerExtensionMethodsRef As ServerExtensionMethodCollection) As Result
        Dim methodResult As New Result()
        Dim connection As New SqlConnection()
        Dim reader As IDataReader = Nothing
        Dim ServerExtensionMethod As ServerExtensionMethod = Nothing

        [Debug]("SOLTAVIK.Helm.Core.dll", ClassName, "GetMethods", "Attempting to retrieve Server Extension Methods from the database.")

        connection.ConnectionString = SOLTAVIK.Helm.Core.Data.HelmData.GetInstance().GetConnStr()

        Try
            connection.Open()

            [Debug]("SOLTAVIK.Helm.Core.dll", ClassName, "GetMethods", String.Format("Executing stored procedure ServerExtensionMethodsGet with parameters (@ExtensionGuid: {0}, Version: {1}, Server Id: {2}).", ExtensionGuid.ToString(), ExtensionVersion, ServerId))

            Dim resultCode As Integer = Helm4DB.ServerExtensionMethodsGet(connection, ExtensionGuid, ExtensionVersion, ServerId, reader)

            If resultCode = 0 Then
                ' Each row gets its own new object, so the items in the collection do not share
                ' state.
                While reader.Read
                    ServerExtensionMethod = New ServerExtensionMethod(CType(reader("ExtensionGuid"), Guid), CType(reader("Version"), String), CType(reader("ServerId"), Integer), CType(reader("ProviderMethodId"), Integer), CType(reader("MethodName"), String), CType(reader("FriendlyName"), String), CType(reader("IsReadOnly"), Boolean), New DateTime(CType(reader("CreationDate"), Long), DateTimeKind.Utc), New DateTime(CType(reader("LastModifiedDate"), Long), DateTimeKind.Utc))
                    ServerExtensionMethodsRef.Add(ServerExtensionMethod)
                End While

                reader.Close()

                [Debug]("SOLTAVIK.Helm.Core.dll", ClassName, "GetMethods", "The stored procedure ServerExtensionMethodsGet executed successfully.")

                methodResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServerExtensionMethodsGet")
            End If
        Catch ex As SqlException
            [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "GetMethods", "The stored procedure ServerExtensionMethodsGet failed with the following exceptions...")
            methodResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServerExtensionMethodsGet")

            For Each sqlError As SqlError In ex.Errors
                [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "GetMethods", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next
            methodResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Server Extension Methods: {0}", ex.StackTrace)
        Finally
            If reader IsNot Nothing Then reader.Dispose()
            If connection.State = ConnectionState.Open Then
                connection.Close()
                connection.Dispose()
            End If
        End Try

        Return methodResult
    End Function

    ''' <summary>
    ''' Writes the method through ServerExtensionMethodAdd only when IsNew is set; otherwise nothing
    ''' touches the database and a Result with no response set is returned. On success the Result
    ''' carries the object's Key, and IsNew and IsDirty are both cleared, so a further Save does
    ''' nothing until the flag is set again.
    ''' </summary>
    Friend Function Save(ByRef ServerExtensionMethodRef As ServerExtensionMethod) As Result
        Dim returnValue As Integer
        Dim methodResult As New Result()
        Dim connection As New SqlConnection()
        ' This builder only formats the parameter list for the debug log; the procedure call takes
        ' the values directly.
        Dim sproc As New Text.StringBuilder

        [Debug]("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Server Extension Method data to the database.")

        If ServerExtensionMethodRef.IsNew Then
            connection.ConnectionString = SOLTAVIK.Helm.Core.Data.HelmData.GetInstance().GetConnStr()

            Try
                sproc.AppendFormat("(@ExtensionGuid: {0}, @Version: {1}, ", ServerExtensionMethodRef.ModuleGuid.ToString(), ServerExtensionMethodRef.Version)
                sproc.AppendFormat("@ServerId: {0}, @ProviderMethodId: {1}, ", ServerExtensionMethodRef.ServerId, ServerExtensionMethodRef.MethodId)
                ' The creation date goes in as ticks, matching how GetMethod and GetMethods read
                ' it back.
                sproc.AppendFormat("@CreationDate: {0})", ServerExtensionMethodRef.CreationDateUTC.Ticks)

                connection.Open()

                [Debug]("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure ServerExtensionMethodAdd with parameters {0}.", sproc.ToString()))

                Dim resultCode As Integer = Helm4DB.ServerExtensionMethodAdd(connection, ServerExtensionMethodRef.ModuleGuid, ServerExtensionMethodRef.Version, ServerExtensionMethodRef.ServerId, ServerExtensionMethodRef.MethodId, ServerExtensionMethodRef.CreationDateUTC.Ticks, returnValue)

                If resultCode = 0 Then
                    [Debug]("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ServerExtensionMethodAdd executed successfully.")

                    methodResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServerExtensionMethodAdd")
                    ' The Key is placed in the Result so the caller can identify the record that
                    ' was added.
                    methodResult.SetString(ServerExtensionMethodRef.Key)

                    ' The flags are cleared only after a zero return code; on failure IsNew stays
                    ' set, so a later Save attempts the insert again.
                    ServerExtensionMethodRef.IsNew = False
                    ServerExtensionMethodRef.IsDirty = False
                End If
            Catch ex As SqlException
                [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ServerExtensionMethodAdd failed with the following exceptions...")
                methodResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServerExtensionMethodAdd")

                For Each sqlError As SqlError In ex.Errors
                    [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next
                methodResult.AdvancedErrors = String.Format("An exception occurred while attempting to add a Server Extension Method: {0}", ex.StackTrace)
            Finally
                If connection.State = ConnectionState.Open Then
                    connection.Close()
                    connection.Dispose()
                End If
            End Try
        End If

        Return methodResult
    End Function

    ''' <summary>
    ''' Removes the record that matches the object's GUID, version, server id and method id. The
    ''' object itself is left unchanged, and on success the Result carries its Key.
    ''' </summary>
    Friend Function Delete(ByRef ServerExtensionMethodRef As ServerExtensionMethod) As Result
        Dim returnValue As Integer
        Dim methodResult As New Result()
        Dim connection As New SqlConnection()
        Dim sproc As New Text.StringBuilder

        [Debug]("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Server Extension Method from the database.")

        connection.ConnectionString = SOLTAVIK.Helm.Core.Data.HelmData.GetInstance().GetConnStr()

        Try
            sproc.AppendFormat("(@ExtensionGuid: {0}, @Version: {1}, ", ServerExtensionMethodRef.ModuleGuid.ToString(), ServerExtensionMethodRef.Version)
            sproc.AppendFormat("@ServerId: {0}, @ProviderMethodId: {1}, ", ServerExtensionMethodRef.ServerId, ServerExtensionMethodRef.MethodId)

            connection.Open()

            [Debug]("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure ServerExtensionMethodDelete with parameters {0}.", sproc.ToString()))

            Dim resultCode As Integer = Helm4DB.ServerExtensionMethodDelete(connection, ServerExtensionMethodRef.ModuleGuid, ServerExtensionMethodRef.Version, ServerExtensionMethodRef.ServerId, ServerExtensionMethodRef.MethodId, returnValue)

            If resultCode = 0 Then
                [Debug]("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure ServerExtensionMethodDelete executed successfully.")

                methodResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServerExtensionMethodDelete")
                methodResult.SetString(ServerExtensionMethodRef.Key)
            End If
        Catch ex As SqlException
            [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure ServerExtensionMethodDelete failed with the following exceptions...")
            methodResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServerExtensionMethodDelete")

            For Each sqlError As SqlError In ex.Errors
                [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next
            methodResult.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Server Extension Method: {0}", ex.StackTrace)
        Finally
            ' Close and Dispose run only when the connection is open, which covers the normal and
            ' SqlException paths once Open has succeeded.
            If connection.State = ConnectionState.Open Then
                connection.Close()
                connection.Dispose()
            End If
        End Try

        Return methodResult
    End Function
#End Region
End Class
