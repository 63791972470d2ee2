' Reads and writes notification template properties in the database through one shared engine
' instance, each row keyed by a template id plus a property name and carrying a string value and
' two UTC timestamps. Each method that touches the database opens its own SqlConnection from
' HelmData's connection string and calls one Helm4DB stored-procedure wrapper. It treats a return
' value of 0 as success and reports SQL errors in a Result instead of throwing them. Timestamps
' travel to and from the database as DateTime tick counts. Create builds a new property and hands
' persistence to the property's own Save, while Save here chooses between add and update using the
' IsNew and IsDirty flags.
Imports SOLTAVIK.Helm.Diagnostics
Imports System.Text
Imports SOLTAVIK.Helm.Response
Imports System.Data.SqlClient
Imports System.Data
Imports SOLTAVIK.Helm.Core.Data

''' <summary>
''' The constructor is private, so instances come only from GetInstance.
''' </summary>
Public Class NotificationTemplatePropertyEngine
    
    ''' <summary>
    ''' Holds the lazily created shared instance; it stays Nothing until the first GetInstance call.
    ''' </summary>
    Private Shared _engine As NotificationTemplatePropertyEngine
    ''' <summary>
    ''' Passed as the class argument to the Log calls so log entries from this engine can be told
    ''' apart.
    ''' </summary>
    Private Const CLASS_NAME As String = "NotificationTemplatePropertyEngine"
    
    Private Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")
    End Sub
    
    ''' <summary>
    ''' Creates the engine on the first call and returns that same object on every later call.
    ''' </summary>
    Public Shared Function GetInstance() As NotificationTemplatePropertyEngine
        If _engine Is Nothing Then
            _engine = New NotificationTemplatePropertyEngine()
        End If
        Return _engine
    End Function
    
    ''' <summary>
    ''' Returns the Result of the property's own Save, or a Failure Result if any exception is
    ''' thrown. NotificationTemplatePropertyRef is replaced by the new object before saving, so the
    ''' caller receives it even when the save fails.
    ''' </summary>
    Public Function Create(NotificationTemplateId as Integer, PropertyName As String, Value As String, ByRef NotificationTemplatePropertyRef As NotificationTemplateProperty) As Result
        Dim result As Result = Nothing        
        ' Read once so a new property starts with identical creation and last-modified times.
        Dim nowUTC As DateTime = DateTime.UtcNow
        Try
            NotificationTemplatePropertyRef = New NotificationTemplateProperty(NotificationTemplateId, PropertyName, Value, nowUTC, nowUTC)
            ' The engine's Save branches on IsNew and takes the add-procedure path only when it is
            ' True.
            NotificationTemplatePropertyRef.IsNew = True
            result = NotificationTemplatePropertyRef.Save()
            If result.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Successfully created PropertyName '{0}'.", PropertyName))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to create PropertyName '{0}'.", PropertyName))
            End If
            
        Catch ex As Exception
            ' Catches every exception type, unlike the other methods here, which catch only
            ' SqlException.
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("The exception {0} occurred while attempting to create a NotificationTemplateProperty.", ex.Message))
            result = New Result
            result.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
            ' The stack trace goes into AdvancedErrors, while the status, code and identifier give
            ' the caller a generic failure.
            result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a NotificationTemplateProperty: {0}.", ex.StackTrace)
        End Try
        Return result    
    End Function
    
    ''' <summary>
    ''' Deletes the row matching the object's NotificationTemplateId and PropertyName and leaves the
    ''' object itself unchanged. Success is set only when the procedure returns 0; for any other
    ''' return value the Result comes back as New Result created it, with no response set.
    ''' Exceptions other than SqlException propagate after the Finally block runs.
    ''' </summary>
    Public Function Delete(ByRef NotificationTemplatePropertyRef As NotificationTemplateProperty) As Result
        Dim result As New Result
        Dim returnValue As Integer
        Dim conn As New SqlConnection        
        
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete a NotificationTemplateProperty from the database.")
        conn.ConnectionString = HelmData.GetInstance().GetConnStr
        
        Try
            
            conn.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll",CLASS_NAME,"Delete", _
            String.Format("Executing stored procedure Billing_FormBasedPaymenGatewayDelete with parameters (@PropertyName: {0}).", NotificationTemplatePropertyRef.PropertyName))            
            ' The row is identified by the pair of template id and property name, the same pair
            ' the single-property read uses.
            returnValue = Helm4DB.NotificationTemplatePropertyDelete(conn,NotificationTemplatePropertyRef.NotificationTemplateId, NotificationTemplatePropertyRef.PropertyName,returnValue)                
            If (returnValue = 0) Then
                'proc worked!
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure Billing_FormBasedPaymenGatewayDelete executed successfully.")                                      
                ' Code 2 with the procedure name marks success; the SQL failure paths use code 3
                ' in the read and delete methods and code 1 in Save.
                result.SetResponse(ResponseStatus.Success,2,"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70","Generic","storedprocedurename=Billing_FormBasedPaymenGatewayDelete")    
            End If
        Catch sqlEx As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure Billing_FormBasedPaymenGatewayDelete failed with the following exceptions...")
            result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70","Generic", "storedprocedurename=Billing_FormBasedPaymenGatewayDelete")
            ' Each SqlError in the exception is logged separately, so an exception carrying
            ' several errors produces one log line per error.
            For Each sqlError As SqlError In sqlEx.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll",CLASS_NAME, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next
            result.AdvancedErrors = String.Format("An exception occurred while attempting to delete an Order: {0}", sqlEx.StackTrace)
        Finally
            ' Close and Dispose run only when the connection actually reached the Open state.
            If conn.State = ConnectionState.Open Then
                conn.Close
                conn.Dispose
            End If
        End Try        
        Return result
    End Function
    
    ''' <summary>
    ''' Looks up one property by template id and name. When the procedure returns 0 and a row comes
    ''' back, NotificationTemplatePropertyRef is replaced with a new object built from that row.
    ''' When no row comes back, the reference is left as the caller passed it, yet the Result is
    ''' still Success, so callers must check the reference as well as the status.
    ''' </summary>
    Public Function GetNotificationTemplateProperty(NotificationTemplateId_param as Integer, PropertyName as String, ByRef NotificationTemplatePropertyRef As NotificationTemplateProperty) As Result
        Dim result As New Result        
        Dim conn As New SqlConnection
        Dim returnValue As Integer
        Dim reader As IDataReader = Nothing
                
        Log.Debug("SOLTAVIK.Helm.Core.dll",CLASS_NAME, "GetNotificationTemplateProperty", "Attempting to retrieve Form Based Payment Gateways from the database.")
        conn.ConnectionString = HelmData.GetInstance().GetConnStr()
        
        Try
            conn.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll",CLASS_NAME, "GetNotificationTemplateProperty", String.Format("Executing stored procedure Billing_NotificationTemplatePropertyGet with parameters - FormPasedPaymentGatewayId {0}", NotificationTemplateId_param))
            returnValue = Helm4DB.NotificationTemplatePropertyGet(conn,NotificationTemplateId_param, PropertyName,reader)
            If returnValue = 0 Then
                
                ' Only the first row is read; any further rows the procedure returns are ignored.
                If reader.Read()
                    ' Each column must be non-null, because CType of DBNull.Value to Integer,
                    ' String or Long throws InvalidCastException, which the SqlException handler
                    ' below does not catch.
                    Dim NotificationTemplateId As Integer = CType(reader("NotificationTemplateId"), Integer)
                    Dim PropName As String = CType(reader("PropertyName"), String)
                    Dim propVal As String = CType(reader("Value"), String)                    
                    ' Dates are stored as DateTime tick counts (100-nanosecond intervals since
                    ' 0001-01-01); for example 621355968000000000 rebuilds as 1970-01-01 00:00:00
                    ' UTC. The kind is set to Utc because Save writes ticks taken from the UTC
                    ' properties.
                    Dim creationDate_long As Long = CType(reader("CreationDate"), long) 
                    Dim creationDateUTC As New DateTime(creationDate_long,System.DateTimeKind.Utc)  
                    Dim lastModifiedDate_long As Long = CType(reader("LastModifiedDate"), Long)
                    Dim lastModifiedDateUTC As New DateTime(lastModifiedDate_long,System.DateTimeKind.Utc)                    
                    NotificationTemplatePropertyRef= new NotificationTemplateProperty(NotificationTemplateId,PropName,propVal,creationDateUTC,lastModifiedDateUTC)
                    reader.Close
                End If
                
                Log.Debug("SOLTAVIK.Helm.Core.dll",CLASS_NAME,"GetNotificationTemplateProperty", "The stored procedure Billing_NotificationTemplatePropertyGet executed successfully.")                                        
                result.SetResponse(ResponseStatus.Success,2,"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70","Generic","storedprocedurename=Billing_NotificationTemplatePropertyGet")
            End If
        Catch sqlEx As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetNotificationTemplateProperty", "The stored procedure Billing_NotificationTemplatePropertyGet failed with the following exceptions...")     
            result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70","Generic", "storedprocedurename=Billing_NotificationTemplatePropertyGet")
            For Each sqlError As SqlError In sqlEx.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetNotificationTemplateProperty", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next
            result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve NotificationTemplateProperty (NotificationTemplateId_param: {0} : PropertyName {1} : {2}", NotificationTemplateId_param, PropertyName, sqlEx.StackTrace)    
        Finally
            ' The reader is disposed before the connection is closed, and only if the wrapper
            ' assigned one.
            If Not(reader Is Nothing) Then
                reader.Dispose
            End If  
            If conn.State = ConnectionState.Open Then
                conn.Close
                conn.Dispose
            End If
        End Try
        
        Return result
    End Function
    
    ''' <summary>
    ''' Appends one object per returned row to the collection the caller passes in. The collection
    ''' must already exist, and it is not cleared first, so reusing a filled collection keeps its
    ''' earlier items. A procedure that returns no rows still yields Success with nothing added.
    ''' </summary>
    Public Function GetNotificationTemplateProperties(NotificationTemplateId_param as Integer, ByRef NotificationTemplatePropertiesRef As NotificationTemplatePropertyCollection) As Result
              
        Dim result As New Result        
        Dim conn As New SqlConnection
        Dim returnValue As Integer
        Dim reader As IDataReader = Nothing
                
        Log.Debug("SOLTAVIK.Helm.Core.dll",CLASS_NAME, "GetNotificationTemplateProperties", "Attempting to retrieve Orders from the database.")
        conn.ConnectionString = HelmData.GetInstance().GetConnStr()
        
        Try
            conn.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetNotificationTemplateProperties", _
                String.Format("Executing stored procedure Billing_NotificationTemplatePropertiesGet with NotificationTemplateId_param {0}.", NotificationTemplateId_param))
            returnValue = Helm4DB.NotificationTemplatePropertiesGet(conn,NotificationTemplateId_param,reader)
            If returnValue = 0 Then
                'proc worked!                
                While( reader.Read() )
                    Dim NotificationTemplateId As Integer = CType(reader("NotificationTemplateId"), Integer)
                    Dim PropName As String = CType(reader("PropertyName"), String)
                    Dim propVal As String = CType(reader("Value"), String)                    
                    Dim creationDate_long As Long = CType(reader("CreationDate"), long) 
                    Dim creationDateUTC As New DateTime(creationDate_long,System.DateTimeKind.Utc)  
                    Dim lastModifiedDate_long As Long = CType(reader("LastModifiedDate"), Long)
                    Dim lastModifiedDateUTC As New DateTime(lastModifiedDate_long,System.DateTimeKind.Utc)                    
                    Dim NotificationTemplateProperty As New NotificationTemplateProperty(NotificationTemplateId,PropName,propVal,creationDateUTC,lastModifiedDateUTC)
                    NotificationTemplatePropertiesRef.Add(NotificationTemplateProperty)
                End While
                reader.Close
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetNotificationTemplateProperties", "The stored procedure NotificationTemplatePropertiesGet executed successfully.")                                        
                result.SetResponse(ResponseStatus.Success,2,"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70","Generic","storedprocedurename=NotificationTemplatePropertiesGet")
            End If
        Catch sqlEx As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetNotificationTemplateProperties", "The stored procedure Billing_NotificationTemplatePropertiesGet failed with the following exceptions...")      
            result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70","Generic", "storedprocedurename=Billing_NotificationTemplatePropertiesGet")
            For Each sqlError As SqlError In sqlEx.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll",CLASS_NAME, "GetNotificationTemplateProperties", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next
            result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve NotificationTemplateProperties: {0}", sqlEx.StackTrace)    
        Finally
            If Not(reader Is Nothing) Then
                reader.Dispose
            End If  
            If conn.State = ConnectionState.Open Then
                conn.Close
                conn.Dispose
            End If
        End Try
        
        Return result
    End Function
    
    ''' <summary>
    ''' Inserts or updates depending on the flags. IsNew True calls the add procedure with the
    ''' creation ticks, and IsNew False with IsDirty True calls the update procedure with the
    ''' last-modified ticks. IsNew False with IsDirty False opens no connection and returns a Result
    ''' with no response set. On success both flags are cleared, so saving the unchanged object
    ''' again does nothing.
    ''' </summary>
    Public Function Save(ByRef NotificationTemplatePropertyRef As NotificationTemplateProperty) As Result
    
        Dim result As New Result
        Dim returnValue As Integer
        Dim conn As New SqlConnection
        Dim sb As New StringBuilder        
        Dim newId As Integer
        Dim NotificationTemplatePropertyId As Integer
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save NotificationTemplateProperty data to the database.")            
        If NotificationTemplatePropertyRef.IsNew = True Then        
            conn.ConnectionString = HelmData.GetInstance().GetConnStr()            
            Try
                ' sb builds a readable parameter list only for the debug log; the wrapper receives
                ' the values as separate arguments.
                sb.AppendFormat ("(@NotificationTemplateId: {0}, @PropertyName {1} @Value {2}, ",NotificationTemplatePropertyRef.NotificationTemplateId, NotificationTemplatePropertyRef.PropertyName, NotificationTemplatePropertyRef.Value)
                sb.AppendFormat ("CreationDate: {0})",NotificationTemplatePropertyRef.CreationDateUTC.Ticks)
                conn.Open
                Log.Debug("SOLTAVIK.Helm.Core.dll",CLASS_NAME,"Save", String.Format("Executing stored procedure Billing_NotificationTemplatePropertyUpdate with parameters {0}.",sb.ToString))
                returnValue = Helm4DB.NotificationTemplatePropertyAdd(conn,NotificationTemplatePropertyRef.NotificationTemplateId,NotificationTemplatePropertyRef.PropertyName,NotificationTemplatePropertyRef.Value,NotificationTemplatePropertyRef.CreationDateUTC.Ticks,NotificationTemplatePropertyId)
                If returnValue = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll",CLASS_NAME,"Save","The stored procedure Billing_NotificationTemplatePropertyAdd executed successfully.")
                    result.SetResponse(ResponseStatus.Success,2,"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70","Generic","storedprocedurename=Billing_NotificationTemplatePropertyAdd")
                    result.SetInteger(newId)
                    ' Clearing IsNew sends later saves of this object down the update path, and
                    ' they run only after IsDirty is set again.
                    NotificationTemplatePropertyRef.IsNew = False
                    NotificationTemplatePropertyRef.IsDirty = False
                End If
            Catch sqlEx As SqlException                
                ' Error 2627 is SQL Server's PRIMARY KEY or UNIQUE constraint violation, treated
                ' here as a duplicate property. It gets its own "NotificationTemplateProperty"
                ' response category instead of "Generic" and leaves AdvancedErrors unset.
                If sqlEx.Number = 2627 Then
                    Log.Error("SOLTAVIK.Helm.Core.dll", "NotificationTemplatePropertyEngine", "Save", "Tried to add a duplicate NotificationTemplateproperty")     
                    result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "NotificationTemplateProperty")
                Else
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_NotificationTemplateAdd failed with the following exceptions...")     
                    result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70","Generic", "storedprocedurename=Billing_NotificationTemplateAdd")
                    For Each sqlError As SqlError In sqlEx.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll",CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                    Next        
                    result.AdvancedErrors = String.Format("An exception occurred while attempting to add an NotificationTemplate: {0} :- {1}", sqlEx.Message, sqlEx.StackTrace)
                End If
            Finally
                If conn.State = ConnectionState.Open Then
                    conn.Close
                    conn.Dispose
                End If
            End Try
            
        Else
            ' we are updating an existing NotificationTemplateProperty
            If NotificationTemplatePropertyRef.IsDirty = True Then
                conn.ConnectionString = HelmData.GetInstance().GetConnStr()            
                Try
                    conn.Open()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure Billing_NotificationTemplatePropertyUpdate with parameters {0}.", sb.ToString))
                    sb.AppendFormat ("@NotificationTemplateId: {0}, @PropertyName {1}, @Value {2}  ",NotificationTemplatePropertyRef.NotificationTemplateId, NotificationTemplatePropertyRef.PropertyName, NotificationTemplatePropertyRef.Value)
                    ' The update sends the object's LastModifiedDateUTC ticks as they stand;
                    ' nothing in this method refreshes that timestamp, so the caller's object must
                    ' already carry the value to store.
                    returnValue = Helm4DB.NotificationTemplatePropertyUpdate(conn,NotificationTemplatePropertyRef.NotificationTemplateId,NotificationTemplatePropertyRef.PropertyName,NotificationTemplatePropertyRef.Value,NotificationTemplatePropertyRef.LastModifiedDateUTC.Ticks,NotificationTemplatePropertyId)
                    If returnValue = 0 Then
                        'proc worked!                
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_NotificationTemplatePropertyUpdate executed successfully.")
                        result.SetResponse(ResponseStatus.Success,2,"7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70","Generic","storedprocedurename=Billing_NotificationTemplatePropertyUpdate")                        
                        NotificationTemplatePropertyRef.IsNew = False
                        NotificationTemplatePropertyRef.IsDirty = False
                    End If
                Catch sqlEx As SqlException        
                    ' Same 2627 handling as the insert path, so an update that hits a key
                    ' constraint reports the duplicate response instead of the generic one.
                    If sqlEx.Number = 2627 Then
                        Log.Error("SOLTAVIK.Helm.Core.dll", "NotificationTemplatePropertyEngine", "Save", "Tried to add a duplicate NotificationTemplateproperty")     
                        result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "NotificationTemplateProperty")
                    Else     
                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_NotificationTemplateUpdate failed with the following exceptions...")     
                        result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70","Generic", "storedprocedurename=Billing_NotificationTemplateUpdate")
                        For Each sqlError As SqlError In sqlEx.Errors
                            Log.Error("SOLTAVIK.Helm.Core.dll",CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                        Next        
                        result.AdvancedErrors = String.Format("An exception occurred while attempting to update  NotificationTemplateProperty: {0} :- {1}", sqlEx.Message, sqlEx.StackTrace)
                    End If
                Finally
                    If conn.State = ConnectionState.Open Then
                        conn.Close
                        conn.Dispose
                    End If
                End Try   
            End If        
        End If     
        
        ' Exceptions other than SqlException in either branch are not caught and reach the caller
        ' after the Finally block closes the connection.
        Return result       
    End Function

End Class
