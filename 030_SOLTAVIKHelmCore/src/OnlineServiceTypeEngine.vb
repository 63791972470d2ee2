Imports System.Data

Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

''' <summary>
''' Keeps one process-wide map of loaded service types. Entries are added here but never removed
''' by this class.
''' </summary>
Friend NotInheritable Class OnlineServiceTypeEngine

#Region " Constants "
    Private Const CLASS_NAME As String = "OnlineServiceTypeEngine"
#End Region

#Region " Constructors "

    ''' <summary>
    ''' Shared constructor.
    ''' </summary>
    ''' <remarks>
    ''' Logs the initialization of the OnlineServiceTypeEngine type.
    ''' </remarks>
    Shared Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
    End Sub

#End Region

#Region " Fields "
    'The following is the dictionary that will keep track of all 
    'OnlineServiceTypes based off of the OnlineServiceTypeCode 
    'for instance:  dictionary(OnlineServiceTypeCode) = OnlineServiceType
    Private Shared Instances As New Dictionary(Of Integer, OnlineServiceType)
#End Region

#Region " Methods "

    ''' <summary>
    ''' Searches within the local list of OnlineServiceTypes for the specified OnlineServiceTypeCode,
    ''' if it is not found then a call to retrieve the OnlineServiceType is made.
    ''' </summary>
    ''' <param name="OnlineServiceTypeCode">The ID of the OnlineServiceType.</param>
    ''' <param name="OnlineServiceTypeRef">An empty reference to an OnlineServiceType object, this object is used and returned only if a success is returned.</param>
    ''' <returns>Result object that indicates the success or failure of this operation.</returns>
    Friend Shared Function GetOnlineServiceType(ByVal OnlineServiceTypeCode As Integer, ByRef OnlineServiceTypeRef As OnlineServiceType) As Result
        ' The whole lookup and database load runs under one lock. Two callers missing the same
        ' code therefore cannot both reach Add, which would throw on a duplicate key. The cost
        ' is that every lookup waits behind any load in progress.
        SyncLock Instances
            If Instances.ContainsKey(OnlineServiceTypeCode) Then
                'Copy referencs to OnlineServiceType object.
                OnlineServiceTypeRef = New OnlineServiceType(Instances(OnlineServiceTypeCode))
                Dim actionResultRef As New Result
                actionResultRef.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceTypeGet")
                Return actionResultRef
            End If
            Dim res As Result = OnlineServiceTypeEngine.RetrieveOnlineServiceType(OnlineServiceTypeCode, OnlineServiceTypeRef)
            ' Only successful loads are cached, so a failed code is queried again on the next
            ' call.
            If res.Status = ResponseStatus.Success Then
                'Add retrieved OnlineServiceTypes to the list of loaded OnlineServiceTypes.
                Instances.Add(OnlineServiceTypeCode, OnlineServiceTypeRef)
            End If

            Return res
        End SyncLock
    End Function

    ''' <summary>
    ''' Retrieves an OnlineServiceType object.
    ''' </summary>
    ''' <param name="OnlineServiceTypeCode">The Online Service Type Code.</param>
    ''' <param name="OnlineServiceTypeRef">A reference to an OnlineServiceType object.</param>
    ''' <returns>Result object that indicates the success or failure of this operation.</returns>
    Friend Shared Function RetrieveOnlineServiceType(ByVal OnlineServiceTypeCode As Integer, ByRef OnlineServiceTypeRef As OnlineServiceType) As Result
        Dim actionResultRef As New Result
        Dim _sqlConn As New System.Data.SqlClient.SqlConnection()
        Dim _OutputTable As IDataReader = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RetrieveOnlineServiceType", "Attempting to retrieve the Online Service Type from the database.")
        _sqlConn.ConnectionString = SOLTAVIK.Helm.Core.Data.HelmData.GetInstance.GetConnStr
        Try
            _sqlConn.Open()

            'Retrieve the online service type.
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RetrieveOnlineServiceType", String.Format("Executing stored procedure OnlineServiceTypeGet with parameters (@OnlineServiceTypeCode: {0}).", OnlineServiceTypeCode))
            ' _OutputTable is filled through the ByRef argument. It is disposed in Finally
            ' whether or not a row was read.
            Dim returnCode As Integer = Helm4DB.OnlineServiceTypeGet(_sqlConn, OnlineServiceTypeCode, _OutputTable)
            ' A nonzero return code skips SetResponse, so the result keeps the state New
            ' Result gives it.
            If returnCode = 0 Then
                If _OutputTable.Read Then
                    ' The date columns are passed as tick counts and marked UTC, with no
                    ' local-time conversion.
                    OnlineServiceTypeRef = New OnlineServiceType( _
                        _OutputTable("OnlineServiceTypeCode"), _
                        _OutputTable("Name"), _
                        _OutputTable("Description"), _
                        New Date(_OutputTable("CreationDate"), DateTimeKind.Utc), _
                        New Date(_OutputTable("LastModifiedDate"), DateTimeKind.Utc))
                    _OutputTable.Close()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RetrieveOnlineServiceType", "The stored procedure OnlineServiceTypeGet executed successfully.")
                    actionResultRef.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceTypeGet")
                Else
                    actionResultRef.Status = ResponseStatus.Failure
                End If
            End If

        Catch ex As SqlClient.SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RetrieveOnlineServiceType", "The stored procedure OnlineServiceTypeGet failed with the following exceptions...")
            actionResultRef.SetResponse(ResponseStatus.[Error], 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OnlineServiceTypeGet")
            For Each sqlErr As SqlClient.SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RetrieveOnlineServiceType", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
            Next
            ' AdvancedErrors carries the stack trace. The individual SQL error messages go
            ' only to the log above.
            actionResultRef.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve the Online Service Type (Online Service Type Code: {0}): {1})", OnlineServiceTypeCode, ex.StackTrace)
        Finally
            If _OutputTable IsNot Nothing Then
                _OutputTable.Dispose()
            End If
            If _sqlConn.State = ConnectionState.Open Then
                _sqlConn.Close()
                _sqlConn.Dispose()
            End If
        End Try

        Return actionResultRef
    End Function

#End Region

End Class
