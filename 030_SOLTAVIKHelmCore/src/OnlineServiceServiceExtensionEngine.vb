' Stores and loads the link records between an online service and a service extension through the
' Helm4DB stored-procedure wrappers. It also provides a list type that finds those records by
' composite key or by provider GUID. Create copies a ServiceExtension's attributes and the
' OnlineService id into a new OnlineServiceServiceExtension, flags it IsNew and hands it to that
' object's own Save. The engine's Save inserts only flagged objects and then clears IsNew and
' IsDirty. GetExtension and GetExtensions rebuild objects from reader columns, turning stored tick
' counts back into UTC dates. Each method that reaches the store opens its own connection from
' HelmData and reports SQL failures through the returned Result.
#Region " Imports "

Imports System.Data
Imports System.Data.SqlClient
Imports System.Text

Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

Imports SOLTAVIK.Helm.Core.Data

#End Region

''' ----------------------------------------------------------------------------
''' Project	 : SOLTAVIK.Helm.Core
''' Class	 : OnlineServiceServiceExtensionEngine
''' 
''' ----------------------------------------------------------------------------
''' <summary>
''' The OnlineServiceServiceExtension Engine manages interactions on behalf of the 
''' OnlineServiceServiceExtension class.
''' </summary>
''' <remarks>
''' All interactions of the OnlineServiceServiceExtension class, such as retrieve
''' and update, are managed by the OnlineServiceServiceExtension Engine.
''' </remarks>
''' ----------------------------------------------------------------------------
Friend NotInheritable Class OnlineServiceServiceExtensionEngine


#Region " Constants "

    ''' <summary>
    ''' Passed as the source name in every log entry the engine writes.
    ''' </summary>
    Private Const CLASS_NAME As String = "OnlineServiceServiceExtensionEngine"

#End Region


#Region " Constructor "

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Creates a new instance of an OnlineServiceServiceExtensionEngine object, and
    ''' initializes the new instance.
    ''' </summary>
    ''' <remarks>
    ''' This class is marked NotInheritable, and its members are marked Shared, so
    ''' this constructor will only be called once, the first time the class is called.
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Shared Sub New()
        ' A Shared constructor runs before the first use of any Shared member, so this entry marks
        ' when the engine is first touched.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")

    End Sub

#End Region


#Region " Public Methods "

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Creates an Online Service Service Extension in the data store.
    ''' </summary>
    ''' <param name="ServiceExtensionRef">The Service Extension whose attributes
    ''' are being used to create the Online Service Service Extension.</param>
    ''' <param name="OnlineServiceRef">The Online Service instance on which the
    ''' Service Extension will be added to create the new Online Service
    ''' Service Extension.</param>
    ''' <param name="OnlineServiceServiceExtensionRef">On return, contains a pointer
    ''' to the new Online Service Service Extension.</param>
    ''' <returns>A Result pointer.</returns>
    ''' ----------------------------------------------------------------------------
    Friend Overloads Shared Function Create(ByRef ServiceExtensionRef As ServiceExtension, ByRef OnlineServiceRef As OnlineService, ByRef OnlineServiceServiceExtensionRef As OnlineServiceServiceExtension) As Result

        ' Assigned either from the new object's Save or in the catch block below.
        Dim _Result As Result = Nothing

        ' Read once so the new record's creation and last-modified dates are the same UTC instant.
        Dim _DateTimeNowUTC As Date = Date.UtcNow

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", "Attempting to create a Online Service Service Extension.")

        Try

            ' Argument order matters: the second argument gets the extension's own ServiceId and
            ' the third its parent's ServiceId, matching the ServiceExtensionId and ServiceId
            ' columns GetExtension reads in those positions. A Nothing Parent, Type or
            ' OnlineServiceType on the source extension throws here, and the catch below turns
            ' that into a failure Result.
            OnlineServiceServiceExtensionRef = New OnlineServiceServiceExtension(OnlineServiceRef.OnlineServiceId, _
                                                     ServiceExtensionRef.ServiceId, _
                                                     ServiceExtensionRef.Parent.ServiceId, _
                                                     ServiceExtensionRef.ServerId, _
                                                     ServiceExtensionRef.Name, _
                                                     ServiceExtensionRef.FriendlyName, _
                                                     ServiceExtensionRef.ProviderGuid, _
                                                     ServiceExtensionRef.Type.Code, _
                                                     ServiceExtensionRef.OnlineServiceType.Code, _
                                                     ServiceExtensionRef.Version, _
                                                     ServiceExtensionRef.IsInstalled, _
                                                     ServiceExtensionRef.ProviderFriendlyName, _
                                                     ServiceExtensionRef.IsIpRequired, _
                                                     _DateTimeNowUTC, _
                                                     _DateTimeNowUTC)

            ' The engine's Save below inserts only objects with IsNew set; without this flag no
            ' row would be added there.
            OnlineServiceServiceExtensionRef.IsNew = True

            ' Persistence goes through the object's own Save, and whatever Result it returns,
            ' success or failure, becomes this method's Result.
            _Result = OnlineServiceServiceExtensionRef.Save()

            If _Result.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Successfully created Online Service Service Extension (Online Service Id: {0}, Service Extension Id: {1}).", OnlineServiceServiceExtensionRef.OnlineServiceId, OnlineServiceServiceExtensionRef.ServiceId))
            Else
                ' The failure text takes its ids from the inputs, which are the same ids the new
                ' object was built with.
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to create Online Service Service (Online Service Id: {0}, Service Extension Id: {1}).", OnlineServiceRef.OnlineServiceId, ServiceExtensionRef.ServiceId))
            End If

        Catch _Exception As Exception

            ' Any exception, not only SQL ones, lands here, so callers get a Failure Result
            ' instead of an exception. If the failure came from Save, the ByRef argument still
            ' holds the constructed, unsaved object.
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", _
                  String.Format("The exception {0} occurred while attempting to create an Online Service Service Extension.", _Exception.Message))

            _Result = New Result()
            ' Response number 1 appears only in this catch; the database methods below use 2 with
            ' Success and 3 with Failure.
            _Result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            ' The stack trace goes into AdvancedErrors, while the exception message appears only
            ' in the log entry above.
            _Result.AdvancedErrors = String.Format("The following exception occurred while attempting to create an Online Service Service Extension: {0}.", _Exception.StackTrace)

        End Try

        Return _Result

    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the indicated Online Service Service Extension from the data store.
    ''' </summary>
    ''' <param name="OnlineServiceId">The identifier of the Online Service to
    ''' be retrieved.</param>
    ''' <param name="ServiceId">The identifier of the Service that contains 
    ''' the Online Service to be retrieved.</param>
    ''' <param name="ServiceExtensionId">The identifier of the Service Extension
    ''' that contains the Online Service to be retrieved.</param>
    ''' <param name="OnlineServiceServiceExtensionRef">On return, contains the
    ''' Online Service Service Extension, if any.</param>
    ''' <returns>A Result pointer.</returns>
    ''' ----------------------------------------------------------------------------
    Friend Overloads Shared Function GetExtension(ByVal OnlineServiceId As Integer, ByVal ServiceId As Integer, ByVal ServiceExtensionId As Integer, ByRef OnlineServiceServiceExtensionRef As OnlineServiceServiceExtension) As Result

        ' SetResponse is called only in the retval = 0 branch and in the SqlException handler, so
        ' a nonzero return code leaves this Result as constructed.
        Dim _Result As New Result()
        Dim _DataConn As New SqlConnection()
        ' Filled by the Helm4DB wrapper through its ByRef argument; starting at Nothing lets the
        ' Finally block skip disposal when no reader was produced.
        Dim _DataReader As IDataReader = Nothing

        Dim _Error As SqlError
        Dim _SqlEx As SqlException

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetExtension", "Attempting to retrieve an Online Service Service Extension from the database.")

        ' Set outside the Try, so any exception while getting the connection string goes straight
        ' to the caller.
        _DataConn.ConnectionString = Core.Data.HelmData.GetInstance().GetConnStr()

        Try

            _DataConn.Open()

            ' Parameter values are logged before the call so a failing call can be matched to its
            ' inputs.
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetExtension", String.Format("Executing stored procedure OnlineServiceServiceExtensionGet with parameters (@OnlineServiceId: {0}, @ServiceId: {1}, ServiceExtensionId: {2}).", OnlineServiceId, ServiceId, ServiceExtensionId))

            Dim retval As Int32
            ' A nonzero return code skips everything below, leaving the ByRef object unchanged.
            retval = Helm4DB.OnlineServiceServiceExtensionGet(_DataConn, OnlineServiceId, ServiceId, ServiceExtensionId, _DataReader)

            If retval = 0 Then

                ' Only the first row is used. With no row the ByRef argument keeps the value the
                ' caller passed in, yet the Result still reports Success.
                If (_DataReader.Read()) Then

                    ' CreationDate and LastModifiedDate hold tick counts (100-nanosecond units
                    ' from DateTime.MinValue), and CreationDate is written in that form by Save.
                    ' For example, 864000000000 ticks becomes exactly one day after MinValue,
                    ' tagged as UTC. Any exception here other than SqlException leaves the method
                    ' after the Finally block runs.
                    OnlineServiceServiceExtensionRef = New OnlineServiceServiceExtension( _
                             _DataReader.Item("OnlineServiceId"), _
                             _DataReader.Item("ServiceExtensionId"), _
                             _DataReader.Item("ServiceId"), _
                             _DataReader.Item("ServerId"), _
                             _DataReader.Item("Name"), _
                             _DataReader.Item("FriendlyName"), _
                             _DataReader.Item("ProviderGuid"), _
                             _DataReader.Item("ProviderTypeCode"), _
                             _DataReader.Item("OnlineServiceTypeCode"), _
                             _DataReader.Item("ProviderVersion"), _
                             _DataReader.Item("IsInstalled"), _
                             _DataReader.Item("ProviderFriendlyName"), _
                             _DataReader.Item("IsIpRequired"), _
                             New Date(_DataReader.Item("CreationDate"), System.DateTimeKind.Utc), _
                             New Date(_DataReader.Item("LastModifiedDate"), System.DateTimeKind.Utc))

                    ' Closed only after a row was read; the Finally block disposes the reader in
                    ' every case.
                    _DataReader.Close()

                End If

                ' Logged after a zero return code whether or not a row came back.
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetExtension", "The stored procedure OnlineServiceServiceExtensionGet executed successfully.")

                ' Success is set whether or not a row was found, so a Success Result alone does
                ' not show that a record exists.
                _Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceServiceExtensionGet")

            End If

        Catch _SqlEx

            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetExtension", "The stored procedure OnlineServiceServiceExtensionGet failed with the following exceptions...")

            ' Failure uses response number 3 with the procedure name as extra text; AdvancedErrors
            ' below adds the ids and the stack trace.
            _Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceServiceExtensionGet")

            ' Each SqlError carried by the exception is logged separately with its procedure,
            ' number and message.
            For Each _Error In _SqlEx.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetExtension", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _Error.Procedure, _Error.Number, _Error.Message))
            Next

            _Result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve the Online Service Service Extension (Online Service Id: {0}, Service Id: {1}, Service Extension Id: {2}): {3}", OnlineServiceId, ServiceId, ServiceExtensionId, _SqlEx.StackTrace)

        Finally

            ' Runs after success, after a handled SqlException and when another exception is
            ' escaping.
            If Not (_DataReader Is Nothing) Then
                _DataReader.Dispose()
            End If

            If _DataConn.State = ConnectionState.Open Then
                _DataConn.Close()
                _DataConn.Dispose()
            End If

        End Try

        Return _Result

    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets all the Online Service Service Extensions associated with the indicated
    ''' Online Service and Service from the data store.
    ''' </summary>
    ''' <param name="OnlineServiceId">The identifier of the Online Service.</param>
    ''' <param name="ServiceId">The identifier of the Service.</param>
    ''' <param name="OnlineServiceServiceExtensionsRef">The list that contains
    ''' the retrieved Online Service Service Extensions.</param>
    ''' <returns>A Result pointer.</returns>
    ''' ----------------------------------------------------------------------------
    Friend Overloads Shared Function GetExtensions(ByVal OnlineServiceId As Integer, _
                                                   ByVal ServiceId As Integer, _
                                                   ByRef OnlineServiceServiceExtensionsRef As OnlineServiceServiceExtensionList) As Result

        Dim _Result As New Result()
        Dim _DataConn As New SqlConnection()
        Dim _DataReader As IDataReader = Nothing
        ' Reused as a variable for each row, but every row gets a new object, so list entries are
        ' distinct instances.
        Dim _OnlineServiceServiceExtensionRef As OnlineServiceServiceExtension = Nothing
        Dim _Error As SqlError
        Dim _SqlEx As SqlException

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetExtensions", "Attempting to retrieve Online Service Service Extensions from the database.")

        _DataConn.ConnectionString = Core.Data.HelmData.GetInstance().GetConnStr()

        Try

            _DataConn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetExtensions", String.Format("Executing stored procedure OnlineServiceServiceExtensionsGet with parameters (@OnlineServiceId: {0}, @ServiceId: {1}).", OnlineServiceId, ServiceId))

            Dim retval As Int32
            ' Same wrapper pattern as GetExtension: a zero return code means the reader was
            ' produced and can be read.
            retval = Helm4DB.OnlineServiceServiceExtensionsGet(_DataConn, OnlineServiceId, ServiceId, _DataReader)

            If retval = 0 Then

                ' Every row is appended in reader order to the caller's list, which must already
                ' exist. Existing entries are kept, so calling twice with the same list adds the
                ' records twice. With zero rows the list is unchanged and the Result still reports
                ' Success.
                While _DataReader.Read()

                    _OnlineServiceServiceExtensionRef = New OnlineServiceServiceExtension( _
                             _DataReader.Item("OnlineServiceId"), _
                             _DataReader.Item("ServiceExtensionId"), _
                             _DataReader.Item("ServiceId"), _
                             _DataReader.Item("ServerId"), _
                             _DataReader.Item("Name"), _
                             _DataReader.Item("FriendlyName"), _
                             _DataReader.Item("ProviderGuid"), _
                             _DataReader.Item("ProviderTypeCode"), _
                             _DataReader.Item("OnlineServiceTypeCode"), _
                             _DataReader.Item("ProviderVersion"), _
                             _DataReader.Item("IsInstalled"), _
                             _DataReader.Item("ProviderFriendlyName"), _
                             _DataReader.Item("IsIpRequired"), _
                             New Date(_DataReader.Item("CreationDate"), System.DateTimeKind.Utc), _
                             New Date(_DataReader.Item("LastModifiedDate"), System.DateTimeKind.Utc))

                    OnlineServiceServiceExtensionsRef.Add(_OnlineServiceServiceExtensionRef)

                End While

                _DataReader.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetExtensions", "The stored procedure OnlineServiceServiceExtensionsGet executed successfully.")

                _Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceServiceExtensionsGet")

            End If

        Catch _SqlEx

            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetExtensions", "The stored procedure OnlineServiceServiceExtensionsGet failed with the following exceptions...")

            _Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceServiceExtensionsGet")

            For Each _Error In _SqlEx.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetExtensions", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _Error.Procedure, _Error.Number, _Error.Message))
            Next

            ' Rows appended before the exception stay in the caller's list even though the Result
            ' reports Failure.
            _Result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve the Online Service Service Extensions (Online Service Id: {0}, Service Id: {1}): {2}", OnlineServiceId, ServiceId, _SqlEx.StackTrace)

        Finally

            If Not (_DataReader Is Nothing) Then
                _DataReader.Dispose()
            End If

            If _DataConn.State = ConnectionState.Open Then
                _DataConn.Close()
                _DataConn.Dispose()
            End If

        End Try

        Return _Result

    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Saves the Online Service Service Extension data to the data store.
    ''' </summary>
    ''' <param name="OnlineServiceServiceExtensionRef">A pointer to the 
    ''' Online Service Service Extension object.</param>
    ''' <returns>A Result pointer.</returns>
    ''' ----------------------------------------------------------------------------
    Friend Overloads Shared Function Save(ByRef OnlineServiceServiceExtensionRef As OnlineServiceServiceExtension) As Result

        Dim _Result As New Result()
        Dim _DataConn As New SqlConnection()
        ' Builds only the parameter text for the debug log, not the SQL that runs.
        Dim _SqlBuf As New StringBuilder()

        Dim _ServiceExtensionId As Integer
        Dim _Rows As Integer
        Dim _Error As SqlError
        Dim _SqlEx As SqlException

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save Online Service Service Extension data to the database.")

        ' Objects without IsNew set get no database call and receive a fresh Result with no
        ' response set; this method has no update path.
        If OnlineServiceServiceExtensionRef.IsNew

            _DataConn.ConnectionString = Core.Data.HelmData.GetInstance().GetConnStr()

            Try

                ' The object's ServiceId is logged as @ServiceExtensionId and its Parent's
                ' ServiceId as @ServiceId, the same mapping the Add call below uses.
                _SqlBuf.AppendFormat("(@OnlineServiceId: {0}, @ServiceId: {1}, ", OnlineServiceServiceExtensionRef.OnlineServiceId, OnlineServiceServiceExtensionRef.Parent.ServiceId)
                ' The creation date is logged as its tick count, the exact value sent to the
                ' database.
                _SqlBuf.AppendFormat("@ServiceExtensionId: {0}, @CreationDate: {1})", OnlineServiceServiceExtensionRef.ServiceId, OnlineServiceServiceExtensionRef.CreationDateUTC.Ticks)

                _DataConn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure OnlineServiceServiceExtensionAdd with parameters {0}.", _SqlBuf.ToString()))

                Dim retval As Int32
                ' CreationDateUTC is stored as Ticks, the form that GetExtension and GetExtensions
                ' turn back into UTC dates.
                retval = Helm4DB.OnlineServiceServiceExtensionAdd(_DataConn, OnlineServiceServiceExtensionRef.OnlineServiceId, OnlineServiceServiceExtensionRef.Parent.ServiceId, OnlineServiceServiceExtensionRef.ServiceId, OnlineServiceServiceExtensionRef.CreationDateUTC.Ticks, _Rows)

                If retval = 0 Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure OnlineServiceServiceExtensionAdd executed successfully.")

                    _Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceServiceExtensionAdd")
                    ' The Result's string value carries the Key of the object just inserted.
                    _Result.SetString(OnlineServiceServiceExtensionRef.Key)

                    ' Clearing IsNew makes any later Save on this object skip the insert. When
                    ' retval is nonzero, both flags stay set and a later Save attempts the insert
                    ' again.
                    OnlineServiceServiceExtensionRef.IsNew = False
                    OnlineServiceServiceExtensionRef.IsDirty = False

                End If

            Catch _SqlEx

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure OnlineServiceServiceExtensionAdd failed with the following exceptions...")

                ' IsNew and IsDirty keep their values here, since only the success branch clears
                ' them.
                _Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceServiceExtensionAdd")

                For Each _Error In _SqlEx.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _Error.Procedure, _Error.Number, _Error.Message))
                Next

                _Result.AdvancedErrors = String.Format("An exception occurred while attempting to add an Online Service Service Extension: {0}", _SqlEx.StackTrace)

            Finally

                If _DataConn.State = ConnectionState.Open Then
                    _DataConn.Close()
                    _DataConn.Dispose()
                End If

            End Try

        End If

        Return _Result

    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Deletes the indicated Online Service Service Extension from the data store.
    ''' </summary>
    ''' <param name="OnlineServiceServiceExtensionRef">A pointer to the 
    ''' Online Service Service Extension to be deleted.</param>
    ''' <returns>A Result pointer.</returns>
    ''' ----------------------------------------------------------------------------
    Friend Overloads Shared Function Delete(ByRef OnlineServiceServiceExtensionRef As OnlineServiceServiceExtension) As Result

        Dim _Result As New Result()
        Dim _DataConn As New SqlConnection()
        Dim _Rows As Integer
        Dim _Error As SqlError
        Dim _SqlEx As SqlException

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete an Online Service Service Extension from the database.")

        _DataConn.ConnectionString = Core.Data.HelmData.GetInstance().GetConnStr()

        Try

            _DataConn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Executing stored procedure OnlineServiceServiceExtensionDelete with parameters (@OnlineServiceId: {0}, @ServiceId: {1}, @ServiceExtensionId: {2}).", _
                OnlineServiceServiceExtensionRef.OnlineServiceId, OnlineServiceServiceExtensionRef.Parent.ServiceId, OnlineServiceServiceExtensionRef.ServiceId))

            Dim retval As Int32
            ' Identifies the row by the same three ids that Save inserts. The object's IsNew and
            ' IsDirty flags are neither checked nor changed, and the object is not removed from
            ' any list.
            retval = Helm4DB.OnlineServiceServiceExtensionDelete(_DataConn, OnlineServiceServiceExtensionRef.OnlineServiceId, OnlineServiceServiceExtensionRef.Parent.ServiceId, OnlineServiceServiceExtensionRef.ServiceId, _Rows)

            If retval = 0 Then

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure OnlineServiceServiceExtensionDelete executed successfully.")

                _Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceServiceExtensionDelete")
                ' Returns the deleted object's Key in the Result, just as Save does after an
                ' insert.
                _Result.SetString(OnlineServiceServiceExtensionRef.Key)

            End If

        Catch _SqlEx

            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure OnlineServiceServiceExtensionDelete failed with the following exceptions...")

            _Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceServiceExtensionDelete")

            For Each _Error In _SqlEx.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _Error.Procedure, _Error.Number, _Error.Message))
            Next

            _Result.AdvancedErrors = String.Format("An exception occurred while attempting to delete an Online Service Service Extension: {0}", _SqlEx.StackTrace)

        Finally

            If _DataConn.State = ConnectionState.Open Then
                _DataConn.Close()
                _DataConn.Dispose()
            End If

        End Try

        Return _Result

    End Function


#End Region

End Class


''' ----------------------------------------------------------------------------
''' Project	 : SOLTAVIK.Helm.Core
''' Class	 : OnlineServiceServiceExtensionList
''' 
''' ----------------------------------------------------------------------------
''' <summary>
''' The OnlineServiceServiceExtensionList extends a System.Collection.Generic.List
''' by adding a lookup method for retrieving an OnlineServiceServiceExtension by 
''' its key.
''' </summary>
''' ----------------------------------------------------------------------------
<Serializable()> Public NotInheritable Class OnlineServiceServiceExtensionList
    Inherits SOLTAVIK.Base.HelmObjectList(Of OnlineServiceServiceExtension)


#Region " Constants "

    Private Const CLASS_NAME As String = "OnlineServiceServiceExtensionList"

#End Region


#Region " Public Methods "

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Determines whether or not an Online Service Service Extension exists in this
    ''' collection.
    ''' </summary>
    ''' <param name="OnlineServiceId">The identifier of the Online Service.</param>
    ''' <param name="ServiceId">The identifier of the Service.</param>
    ''' <param name="ServiceExtensionId">The identifier of the Service Extension.</param>
    ''' <param name="OnlineServiceServiceExtensionRef">Contains the
    ''' the Online Service Service Extension if it exists; 
    ''' otherwise it contains NULL.</param>
    ''' <returns>True if the object exists; otherwise false.</returns>
    ''' ----------------------------------------------------------------------------
    Public Overloads Function Contains(ByVal OnlineServiceId As Integer, ByVal ServiceId As Integer, ByVal ServiceExtensionId As Integer, ByRef OnlineServiceServiceExtensionRef As OnlineServiceServiceExtension) As Boolean
        ' Joins the three ids with vertical bars, so 12, 3 and 45 become "12|3|45", and leaves the
        ' matching to the base list's string-key Contains.
        Return Me.Contains(OnlineServiceId & "|" & ServiceId & "|" & ServiceExtensionId, OnlineServiceServiceExtensionRef)
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Determines whether or not an Online Service Service Extension exists in this
    ''' collection.
    ''' </summary>
    ''' <param name="ProviderGuid">The Global Unique Identifier for the Service Extension.</param>
    ''' <param name="OnlineServiceServiceExtensionRef">Contains the
    ''' the Online Service Service Extension if it exists; 
    ''' otherwise it contains NULL.</param>
    ''' <returns>True if the object exists; otherwise false.</returns>
    ''' ----------------------------------------------------------------------------
    Public Overloads Function Contains(ByVal ProviderGuid As System.Guid, ByRef OnlineServiceServiceExtensionRef As OnlineServiceServiceExtension) As Boolean

        ' Walks the items in list order; the first item whose ProviderGuid equals the argument is
        ' returned.
        Dim _EnumOnlineServiceServiceExtensionList As List(Of OnlineServiceServiceExtension).Enumerator
        Dim _OnlineServiceServiceExtensionRef As OnlineServiceServiceExtension
        Dim _Result As Boolean = False

        Try

            _EnumOnlineServiceServiceExtensionList = Me.GetEnumerator

            While (_EnumOnlineServiceServiceExtensionList.MoveNext())

                _OnlineServiceServiceExtensionRef = _EnumOnlineServiceServiceExtensionList.Current

                ' CompareTo returns 0 only when both Guids are equal.
                If (_OnlineServiceServiceExtensionRef.ProviderGuid.CompareTo(ProviderGuid) = 0) Then

                    OnlineServiceServiceExtensionRef = _OnlineServiceServiceExtensionRef
                    ' Returning from inside Try still runs the Finally block, so the enumerator is
                    ' disposed on both the match and the no-match paths.
                    Return True

                End If

            End While

        Finally

            _EnumOnlineServiceServiceExtensionList.Dispose()

        End Try

        ' Reached only when no item matched, including an empty list, so this is always False. The
        ' ByRef argument then keeps whatever value the caller passed in.
        Return _Result

    End Function

#End Region


End Class
