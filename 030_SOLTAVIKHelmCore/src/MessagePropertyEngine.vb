' Performs the database side of message properties through stored procedures: loading every
' property of a template, loading one by name, plugin GUID and template id, and inserting,
' updating and deleting. One shared instance is handed out by GetInstance, and
' MessageProperty.Save and Delete call into it after their own permission checks. Each method that
' touches the database opens its own SqlConnection, calls a Helm4DB wrapper, treats a returned
' status of 0 as success, and turns a SqlException into a failure Result with every SqlError
' logged. Dates travel to and from the database as UTC tick counts, so a value read back equals
' the one written.
Imports System.Data.SqlClient
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports System.Text

''' <summary>
''' Used here by MessageProperty and MessagePropertyCollection as their only route to the message
''' property tables.
''' </summary>
Friend NotInheritable Class MessagePropertyEngine

#Region "Class Definitions"

    ''' <summary>
    ''' Holds the single instance built by GetInstance; the constructor is Private, so this field is
    ''' the only source of engine objects.
    ''' </summary>
    Private Shared _engine As MessagePropertyEngine
    Private Const ClassName As String = "MessagePropertyEngine"

#End Region

#Region "Constructors/Destructors"

    Private Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

#End Region

#Region "Public Methods - Object Creation (Static)"

    ''' <summary>
    ''' Creates the engine on the first call and returns the same instance afterwards; the engine
    ''' keeps no per-call state in fields, so every method works only from its arguments and locals.
    ''' </summary>
    Friend Shared Function GetInstance() As MessagePropertyEngine
        If _engine Is Nothing Then
            _engine = New MessagePropertyEngine()
        End If

        Return _engine
    End Function

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Builds a new object whose creation and last-modified dates are the same UTC moment, marks it
    ''' new, and saves it through MessageProperty.Save, so both the permission check and this
    ''' engine's insert path apply. MessagePropertyRef is assigned before the save, so when the save
    ''' fails the caller still receives the unsaved object, with IsNew still set, alongside a
    ''' failure Result.
    ''' </summary>
    Friend Function Create(ByVal PropertyName As String, ByVal PluginGuid As Guid, ByVal TemplateId As Integer, ByVal PropertyValue As String, ByRef MessagePropertyRef As MessageProperty) As Result

        Dim ResultRef As Result = Nothing
        Dim WorkingDate As Date = Date.UtcNow

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Message Property.")

        Try

            MessagePropertyRef = New MessageProperty(PropertyName, PluginGuid, TemplateId, PropertyValue, WorkingDate, WorkingDate)
            ' Setting IsNew is what routes the later engine Save to MessagePropertyAdd rather than
            ' MessagePropertyUpdate.
            MessagePropertyRef.IsNew = True

            ResultRef = MessagePropertyRef.Save()
            If ResultRef.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Message Property Name {0}.", MessagePropertyRef.Name))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Message Property Name {0}.", PropertyName))
            End If

        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Message Property.", ex.Message))

            ' A fresh Result is built here because ResultRef may still be Nothing when the
            ' exception came from the constructor or from Save.
            ResultRef = New Result()
            ResultRef.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            ResultRef.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Message Property: {0}.", ex.StackTrace)

        End Try

        Return ResultRef

    End Function

    ''' <summary>
    ''' Appends every row returned for TemplateId to the caller's collection, which must already
    ''' exist because each row goes through Add. The collection is not cleared first, so calling
    ''' twice with the same collection offers the same rows to Add again. Success is set only when
    ''' the procedure returns 0; a non-zero status leaves ResultRef as a freshly constructed Result.
    ''' </summary>
    Friend Function GetProperties(ByVal TemplateId As Integer, ByRef MessagePropertiesRef As MessagePropertyCollection) As Result

        Dim ResultRef As New Result()
        Dim Connection As New SqlConnection()
        Dim DataReader As IDataReader = Nothing
        Dim MessagePropertyItem As MessageProperty = Nothing
        ' Never assigned, so it keeps the Guid default value and serves as the fallback PluginGuid
        ' for rows whose column is DBNull.
        Dim PluginGuid As Guid

        Dim Status As Integer
        Dim CreationDate As Date
        Dim LastModifiedDate As Date

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperties", "Attempting to retrieve Message Properties from the database.")

        ' The connection string is read outside the Try, so a failure to obtain it propagates to
        ' the caller instead of becoming a failure Result.
        Connection.ConnectionString = Data.HelmData.GetInstance().GetConnStr()

        Try

            Connection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperties", String.Format("Executing stored procedure MessagePropertiesGet with parameters (@TemplateId: {0}).", TemplateId))

            'Execute the stored procedure.
            Status = Helm4DB.MessagePropertiesGet(Connection, TemplateId, DataReader)
            ' A non-zero status skips reading entirely; the Finally block still disposes the
            ' reader if the wrapper assigned one.
            If Status = 0 Then

                While DataReader.Read()

                    ' The columns hold tick counts; building the Date with DateTimeKind.Utc
                    ' restores the exact UTC values that Save wrote using .Ticks.
                    CreationDate = New Date(CLng(DataReader("CreationDate")), DateTimeKind.Utc)
                    LastModifiedDate = New Date(CLng(DataReader("LastModifiedDate")), DateTimeKind.Utc)
                    ' A NULL PluginGuid becomes the default Guid, so that row's Key contains the
                    ' default value's text. PropertyName and PropertyValue go through CStr, which
                    ' raises an exception on DBNull rather than yielding an empty string.
                    MessagePropertyItem = New MessageProperty(CStr(DataReader("PropertyName")), _
                                                     If(DataReader("PluginGuid") Is DBNull.Value, PluginGuid, DirectCast(DataReader("PluginGuid"), Guid)), _
                                                     CInt(DataReader("TemplateId")), _
                                                     CStr(DataReader("PropertyValue")), _
                                                     CreationDate, _
                                                     LastModifiedDate)

                    MessagePropertiesRef.Add(MessagePropertyItem)

                End While

                ' Closed here on the normal path; the Finally block disposes the reader on every
                ' path, including when converting a row throws.
                DataReader.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperties", "The stored procedure MessagePropertiesGet executed successfully.")

                ResultRef.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=MessagePropertiesGet")

            End If

        Catch ex As SqlException
            ' Only SqlException is caught; any other exception, such as a failed cast while
            ' building an object, propagates to the caller after the Finally block runs.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperties", "The stored procedure MessagePropertiesGet failed with the following exceptions...")
            ResultRef.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=MessagePropertiesGet")

            Dim Err As SqlError
            For Each Err In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperties", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", Err.Procedure, Err.Number, Err.Message))
            Next

            ' AdvancedErrors carries the stack trace, while the individual SQL error numbers and
            ' messages go only to the log above.
            ResultRef.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Message Properties (Template Id: {0}): {1}", TemplateId, ex.StackTrace)

        Finally

            If Not DataReader Is Nothing Then
                DataReader.Dispose()
            End If

            ' Close and Dispose run only when the connection reached the Open state, so an
            ' exception thrown by Open itself needs no cleanup here.
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
                Connection.Dispose()
            End If

        End Try

        Return ResultRef

    End Function

    ''' <summary>
    ''' Reads at most one row: when the procedure returns 0, the first row, if any, becomes
    ''' MessagePropertyRef, and Success is reported whether or not a row was found. When nothing
    ''' matches, MessagePropertyRef keeps whatever the caller passed in, which is why
    ''' MessagePropertyCollection.Entry checks it for Nothing.
    ''' </summary>
    Friend Function GetProperty(ByVal PropertyName As String, ByVal PluginGuid As Guid, ByVal TemplateId As Integer, ByRef MessagePropertyRef As MessageProperty) As Result

        Dim ResultRef As New Result()
        Dim Conn As New SqlConnection()
        Dim Reader As IDataReader = Nothing
        Dim Status As Integer
        Dim CreationDate As Date
        Dim LastModifiedDate As Date
        Dim Parameters As New StringBuilder()
        ' Left at the Guid default and used as the PluginGuid for a row whose column is DBNull.
        Dim DefaultGuid As Guid

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", "Attempting to retrieve a Message Property from the database.")

        'Set up the database connection.
        Conn.ConnectionString = Data.HelmData.GetInstance().GetConnStr()

        Try

            'Build the log message for the stored procedure execution.
            Parameters.AppendFormat("(@PropertyName: {0}, ", PropertyName)
            ' This parameter text is built only for the debug message; the stored procedure
            ' receives the typed arguments directly.
            Parameters.AppendFormat("@PluginGuid: {0}, ", PluginGuid.ToString())
            Parameters.AppendFormat("@TemplateId : {0})", TemplateId)

            'Open the connection.
            Conn.Open()

            'Execute the stored procedure.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", String.Format("Executing stored procedure MessagePropertyGet with parameters ({0}).", Parameters.ToString()))
            Status = Helm4DB.MessagePropertyGet(Conn, PropertyName, PluginGuid, TemplateId, Reader)
            If Status = 0 Then

                If Reader.Read() Then

                    CreationDate = New Date(CLng(Reader("CreationDate")), DateTimeKind.Utc)
                    LastModifiedDate = New Date(CLng(Reader("LastModifiedDate")), DateTimeKind.Utc)
                    MessagePropertyRef = New MessageProperty(CStr(Reader("PropertyName")), _
                                                             If(Reader("PluginGuid") Is DBNull.Value, DefaultGuid, DirectCast(Reader("PluginGuid"), Guid)), _
                                                             CInt(Reader("TemplateId")), _
                                                             CStr(Reader("PropertyValue")), _
                                                             CreationDate, _
                                                             LastModifiedDate)

                    ' The reader is closed only when a row was read; the Finally block disposes it
                    ' in every case.
                    Reader.Close()

                End If

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", "The stored procedure MessagePropertyGet executed successfully.")
                ResultRef.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=MessagePropertyGet")

            End If

        Catch ex As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", "The stored procedure MessagePropertyGet failed with the following exceptions...")
            ResultRef.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=MessagePropertyGet")

            Dim Err As SqlError
            For Each Err In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", Err.Procedure, Err.Number, Err.Message))
            Next

            ResultRef.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Message Property: {0}", ex.StackTrace)

        Finally
            If Not Reader Is Nothing Then
                Reader.Dispose()
            End If

            If Conn.State = ConnectionState.Open Then
                Conn.Close()
                Conn.Dispose()
            End If

        End Try

        Return ResultRef

    End Function

    ''' <summary>
    ''' Chooses the stored procedure from the object's state. IsNew leads to MessagePropertyAdd with
    ''' the creation ticks; otherwise IsDirty leads to MessagePropertyUpdate with the last-modified
    ''' ticks; an object that is neither gets back a fresh Result and no database call is made.
    ''' IsNew is tested first, so an object that is both new and dirty is inserted, not updated.
    ''' </summary>
    Friend Function Save(ByRef MessagePropertyRef As MessageProperty) As Result

        Dim ResultRef As New Result()
        Dim Connection As New SqlConnection()
        Dim Status As Integer
        Dim Id As Integer
        Dim Parameters As New StringBuilder()

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Message Property data to the database.")

        If (MessagePropertyRef.IsNew) Then
            'Set the connection string.
            Connection.ConnectionString = Data.HelmData.GetInstance().GetConnStr()

            Try

                Parameters.AppendFormat("(@PropertyName: {0}, ", MessagePropertyRef.Name)
                Parameters.AppendFormat("@PluginGuid: {0}, ", MessagePropertyRef.PluginGuid.ToString())
                Parameters.AppendFormat("@TemplateId: {0}, @PropertyValue: {1}, ", MessagePropertyRef.TemplateId, MessagePropertyRef.Value)
                Parameters.AppendFormat("@CreationDate: {0})", MessagePropertyRef.CreationDateUTC.Ticks)

                'Open the connection.
                Connection.Open()

                'Execute the stored procedure.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure MessagePropertyAdd with parameters {0}.", Parameters.ToString()))
                ' The insert sends CreationDateUTC ticks, which Create set to the moment the
                ' object was built, not the LastModifiedDateUTC that MessageProperty.Save stamped
                ' just before this call.
                Status = Helm4DB.MessagePropertyAdd(Connection, MessagePropertyRef.Name, MessagePropertyRef.PluginGuid, MessagePropertyRef.TemplateId, MessagePropertyRef.Value, MessagePropertyRef.CreationDateUTC.Ticks, Id)
                If Status = 0 Then
                    'set the response.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure MessagePropertyAdd executed successfully.")
                    ResultRef.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=MessagePropertyAdd")

                    'Set the object's key for the response.
                    ResultRef.SetString(MessagePropertyRef.Key)

                    'Set the object's state to non-new and clean.
                    MessagePropertyRef.IsNew = False
                    ' Clearing both flags after a successful insert means a later Save with no
                    ' further change makes no database call, and a later Value change takes the
                    ' update path.
                    MessagePropertyRef.IsDirty = False

                End If

            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure MessagePropertyAdd failed with the following exceptions...")
                ResultRef.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=MessagePropertyAdd")

                Dim Err As SqlError
                For Each Err In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", Err.Procedure, Err.Number, Err.Message))
                Next

                ResultRef.AdvancedErrors = String.Format("An exception occurred while attempting to add a Message Property: {0}", ex.StackTrace)

            Finally
                If Connection.State = ConnectionState.Open Then
                    Connection.Close()
                    Connection.Dispose()
                End If

            End Try
        ElseIf (MessagePropertyRef.IsDirty) Then

            'Set the connection string.
            Connection.ConnectionString = Data.HelmData.GetInstance().GetConnStr()

            Try

                'Build the log message for the stored procedure execution.
                Parameters.AppendFormat("(@PropertyName: {0}, ", MessagePropertyRef.Name)
                Parameters.AppendFormat("@PluginGuid: {0}, ", MessagePropertyRef.PluginGuid.ToString())
                Parameters.AppendFormat("@TemplateId: {0}, @PropertyValue: {1}, ", MessagePropertyRef.TemplateId, MessagePropertyRef.Value)
                ' LastModifiedDateUTC was stamped by MessageProperty.Save just before this call,
                ' so the update records the time of the save rather than the time of the last
                ' Value change.
                Parameters.AppendFormat("@LastModifiedDate: {0})", MessagePropertyRef.LastModifiedDateUTC.Ticks)

                'Open the connection.
                Connection.Open()

                'Execute the stored procedure.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure MessagePropertyUpdate with parameters {0}.", Parameters.ToString()))
                ' The update path clears IsDirty on success but does not reset IsNew.
                Status = Helm4DB.MessagePropertyUpdate(Connection, MessagePropertyRef.Name, MessagePropertyRef.PluginGuid, MessagePropertyRef.TemplateId, MessagePropertyRef.Value, MessagePropertyRef.LastModifiedDateUTC.Ticks, Id)
                If Status = 0 Then
                    'set the response.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure MessagePropertyUpdate executed successfully.")
                    ResultRef.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=MessagePropertyUpdate")

                    'Set the object's key for the response.
                    ResultRef.SetString(MessagePropertyRef.Key)

                    'Set the object's state to clean.
                    MessagePropertyRef.IsDirty = False

                End If

            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure MessagePropertyUpdate failed with the following exceptions...")
                ResultRef.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=MessagePropertyUpdate")

                Dim Err As SqlError
                For Each Err In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", Err.Procedure, Err.Number, Err.Message))
                Next

                ResultRef.AdvancedErrors = String.Format("An exception occurred while attempting to update a Message Property: {0}", ex.StackTrace)

            Finally
                If Connection.State = ConnectionState.Open Then
                    Connection.Close()
                    Connection.Dispose()
                End If

            End Try
        End If

        Return ResultRef

    End Function

    ''' <summary>
    ''' Deletes by name, plugin GUID and template id whatever the object's IsNew or IsDirty state;
    ''' on status 0 it reports success and puts the object's Key into the result. It changes no
    ''' flags on the object, because MessageProperty.Delete sets IsDeleted itself once this returns
    ''' success.
    ''' </summary>
    Friend Function Delete(ByRef MessagePropertyRef As MessageProperty) As Result

        Dim ResultRef As New Result()
        Dim Connection As New SqlConnection()
        Dim Status As Integer
        Dim Id As Integer
        Dim Parameters As New StringBuilder()

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Message Property from the database.")

        'Set the connection string.
        Connection.ConnectionString = Data.HelmData.GetInstance().GetConnStr()

        Try

            'Build the log message for the stored procedure execution.
            Parameters.AppendFormat("(@PropertyName: {0}, ", MessagePropertyRef.Name)
            Parameters.AppendFormat("@PluginGuid: {0}, ", MessagePropertyRef.PluginGuid.ToString())
            Parameters.AppendFormat("@TemplateId: {0}, @LastModifiedDate: {1})", MessagePropertyRef.TemplateId, MessagePropertyRef.LastModifiedDateUTC.Ticks)

            'Open the connection.
            Connection.Open()

            'Execute the stored procedure.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure MessagePropertyDelete with parameters ({0}).", Parameters.ToString()))
            Status = Helm4DB.MessagePropertyDelete(Connection, MessagePropertyRef.Name, MessagePropertyRef.PluginGuid, MessagePropertyRef.TemplateId, Id)
            If Status = 0 Then
                'set the response.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure MessagePropertyDelete executed successfully.")
                ResultRef.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=MessagePropertyDelete")

                'Set the object's key for the response.
                ResultRef.SetString(MessagePropertyRef.Key)

            End If

        Catch ex As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure MessagePropertyDelete failed with the following exceptions...")
            ResultRef.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=MessagePropertyDelete")

            Dim Err As SqlError
            For Each Err In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", Err.Procedure, Err.Number, Err.Message))
            Next

            ResultRef.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Message Property: {0}", ex.StackTrace)

        Finally

            ' Close and Dispose run only when the connection reached the Open state, so an
            ' exception thrown by Open itself leaves nothing to release here.
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
                Connection.Dispose()
            End If

        End Try

        Return ResultRef

    End Function


#End Region

End Class
