#Region " Imports Statements "
Imports System
Imports System.Collections
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports SOLTAVIK.Helm.Core.Data.HelmData
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
#End Region

''' <summary>
''' Data-access engine for subdomain records. Every public call opens its own connection, runs
''' one stored procedure through Helm4DB, logs the outcome and reports it through a Result.
''' Status codes are 2 for success, 3 for a SqlException and 1 for any exception caught in
''' Create.
''' </summary>
Friend NotInheritable Class SubDomainEngine

#Region " Constructor And Private members "

    '
    ' Static member which will hold the instance for this Singleton.
    '
    Private Shared _engine As SubDomainEngine
    Private Const CLASS_NAME As String = "SubDomainEngine"

    '
    ' Marked private to prevent the compiler from generating a default public
    ' construtor.
    '
    Private Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
    End Sub

#End Region

    '' 
    '' Get Instance Method for Singleton Engine
    '' 
    Friend Shared Function GetInstance() As SubDomainEngine

        ' The instance is created on the first call and the same one is returned afterwards.
        ' The private constructor leaves this as the only way to obtain it.
        If (_engine Is Nothing) Then
            _engine = New SubDomainEngine()
        End If
        Return _engine

    End Function

#Region " Domain Methods "

    ' Name:        Create
    ' Abstract:    Facilitates the creation of sub domains.
    Friend Function Create(ByVal DomainId As Integer, ByVal SubDomainName As String, ByRef SubDomainRef As SubDomain) As Result

        Dim creationDateTime As DateTime
        Dim response As Result = Nothing
        ' One UTC reading is used for both the creation and last-modified dates, so a freshly
        ' created record starts with the two values equal.
        creationDateTime = DateTime.UtcNow

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", "Attempting to create a Sub Domain.")

        Try
            ' -1 is passed as the identity because no row exists yet. The assigned identity
            ' comes back from the add procedure, not from this constructor call.
            SubDomainRef = New SubDomain(-1, DomainId, SubDomainName, creationDateTime, creationDateTime)

            ' Persisting is left to the object's own Save. Its Result is returned as is unless
            ' an exception is thrown.
            response = SubDomainRef.Save()

            If response.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Successfully created Sub Domain (Identity: {0}, Name: {1}).", SubDomainRef.SubDomainId, SubDomainRef.Name))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to create Sub Domain {0}.", SubDomainName))
            End If

        Catch ex As Exception
            ' Unlike the other methods, Create catches every exception type. A failure here is
            ' reported with code 1, while SQL failures inside the data calls are reported with
            ' code 3.
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("The exception {0} occurred while attempting to create a Sub Domain.", ex.Message))

            response = New Result()
            response.SetResponse(ResponseStatus.Failed, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            response.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Sub Domain: {0}.", ex.StackTrace)
        End Try

        Return response

    End Function

    '' 
    '' GetSubDomain : Get the Sub Domain object with a given SubDomainId
    '' 
    Friend Function GetSubDomain(ByVal SubDomainId As Integer, ByRef SubDomainRef As SubDomain) As Result

        Dim response As New Result()
        Dim sqlconn As New SqlConnection()
        Dim reader As IDataReader = Nothing
        Dim spresult As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetSubDomain", "Attempting to retrieve a Sub Domain from the database.")

        ' A fresh connection string is read on every call. No connection is shared between
        ' methods or kept between calls.
        sqlconn.ConnectionString = Data.HelmData.GetInstance().GetConnStr()

        '
        ' Everything is ready, attempt to execute the stored procedure
        ' (SubDomainGet).
        '
        Try
            sqlconn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetSubDomain", String.Format("Executing stored procedure SubDomainGet with parameters (@SubDomainId: {0}).", SubDomainId))
            ' The reader comes back through the ByRef argument. It is only read when the
            ' procedure returns 0.
            spresult = Helm4DB.SubDomainGet(sqlconn, SubDomainId, reader)

            '
            ' At this point, the stored procedure SubDomainGet has executed. Let's
            ' check its return value to determine whether or not we had success.
            '
            If (spresult = 0) Then

                '
                ' SubDomain was retrieved. Set the response status and message as such.
                '
                Dim moreData As Boolean = reader.Read()
                ' When no row matches, SubDomainRef keeps whatever the caller passed in, yet
                ' the result below is still set to Success. Callers must check the reference,
                ' not only the status, to see whether a record was found.
                If moreData Then

                    ' Dates are stored as DateTime ticks, which are 100-nanosecond units, and
                    ' are rebuilt here as UTC. For example, two values one second apart differ
                    ' by 10,000,000. CInt and CLng throw InvalidCastException on a DBNull
                    ' column. That exception is not caught here and propagates after the
                    ' Finally block runs.
                    SubDomainRef = New SubDomain( _
                                                        CInt(reader.Item("SubDomainId")), _
                                                        CInt(reader.Item("DomainId")), _
                                                        CStr(reader.Item("Name")), _
                                                        New DateTime(CLng(reader.Item("CreationDate")), DateTimeKind.Utc), _
                                                        New DateTime(CLng(reader.Item("LastModifiedDate")), DateTimeKind.Utc) _
                                                        )

                    ' Clean up 
                    reader.Close()
                End If

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetSubDomain", "The stored procedure SubDomainGet executed successfully.")
                ' Code 2 marks a successful stored-procedure call. The procedure name travels
                ' in the detail text so the message can name it.
                response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=SubDomainGet")
            End If

        Catch ex As SqlException
            '
            ' An unexpected error occured, or the account is in the wrong state.
            '
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetSubDomain", "The stored procedure SubDomainGet failed with the following exceptions...")

            ' Every SqlError in the exception is logged separately below. The stack trace, not
            ' the message list, goes into AdvancedErrors.
            response.SetResponse(ResponseStatus.Failed, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=SubDomainGet")

            For Each err As SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetSubDomain", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
            Next

            response.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Sub Domain (Sub Domain Id: {0}): {1}", SubDomainId, ex.StackTrace)
        Finally

            ' The reader is disposed before the connection is closed, since it reads through
            ' that connection. Both steps sit in Finally so they also run after an exception
            ' that is not caught here.
            If (reader IsNot Nothing) Then
                reader.Dispose()
            End If

            If (sqlconn.State = System.Data.ConnectionState.Open) Then
                sqlconn.Close()
                sqlconn.Dispose()
            End If
        End Try

        Return response

    End Function

    '' 
    '' GetSubDomains : Get all Sub Domain objects of a given Domain.
    '' 
    Friend Function GetSubDomains(ByVal DomainId As Integer, ByRef SubDomainsRef As SubDomainCollection) As Result

        Dim response As New Result()
        Dim sqlconn As New SqlConnection()
        Dim spresult As Integer
        Dim subDomain As SubDomain = Nothing
        Dim reader As IDataReader = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetSubDomains", "Attempting to retrieve Sub Domains from the database.")

        sqlconn.ConnectionString = Data.HelmData.GetInstance().GetConnStr()

        '
        ' Everything is ready, attempt to execute the stored procedure
        ' (SubDomainsGet).
        '
        Try
            sqlconn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetSubDomains", String.Format("Executing stored procedure SubDomainsGet with parameters (@DomainId: {0}).", DomainId))
            ' Rows are added to the collection the caller supplies. It must already exist,
            ' because Add is called on it directly, and it is not cleared first, so existing
            ' entries stay ahead of the new ones.
            spresult = Helm4DB.SubDomainsGet(sqlconn, DomainId, reader)

            '
            ' At this point, the stored procedure SubDomainsGet has executed. Let's
            ' check its return value to determine whether or not we had success.
            '
            If (spresult = 0) Then
                ' A domain with no subdomains produces no rows. The collection is then left
                ' unchanged and the result is still Success.
                While reader.Read()
                    subDomain = New SubDomain( _
                                                        CInt(reader.Item("SubDomainId")), _
                                                        CInt(reader.Item("DomainId")), _
                                                        CStr(reader.Item("Name")), _
                                                        New DateTime(CLng(reader.Item("CreationDate")), DateTimeKind.Utc), _
                                                        New DateTime(CLng(reader.Item("LastModifiedDate")), DateTimeKind.Utc) _
                                                        )
                    SubDomainsRef.Add(subDomain)
                End While

                ' Clean up
                reader.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetSubDomains", "The stored procedure SubDomainsGet executed successfully.")
                response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=SubDomainsGet")
            End If

        Catch ex As SqlException
            '
            ' An unexpected error occured, or the account is in the wrong state.
            '
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetSubDomains", "The stored procedure SubDomainsGet failed with the following exceptions...")

            response.SetResponse(ResponseStatus.Failed, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=SubDomainsGet")

            For Each err As SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetSubDomains", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
            Next

            response.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Sub Domains (Domain Id: {0}): {1}", DomainId, ex.StackTrace)
        Finally

            If (reader IsNot Nothing) Then
                reader.Dispose()
            End If

            If (sqlconn.State = System.Data.ConnectionState.Open) Then
                sqlconn.Close()
                sqlconn.Dispose()
            End If
        End Try

        Return response

    End Function

    ' Name:        Exists
    ' Abstract:    Checks to see if a subdomain is already defined in the database.
    '              if so, returns true, otherwise false.
    Friend Shared Function Exists(ByVal OnlineServiceId As Integer, ByVal Name As String) As Boolean

        ' This Result is only filled for logging symmetry. Exists returns just the Boolean, so
        ' the caller never sees the status.
        Dim response As New Result()
        Dim spresult As Integer
        Dim sqlconn As New SqlConnection()
        Dim subDomainId As Integer
        Dim reader As IDataReader = Nothing
        Dim subDomainExists As Boolean = False

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Exists", "Attempting to determine if a Sub Domain exists on the database.")

        sqlconn.ConnectionString = Data.HelmData.GetInstance().GetConnStr()

        '
        ' Everything is ready, attempt to execute the stored procedure
        ' (CheckSubDomainExists).
        '
        Try
            sqlconn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Exists", String.Format("Executing stored procedure CheckSubDomainExists with parameters (@OnlineServiceId: {0}, @Name: {1}).", OnlineServiceId, Name))
            ' This overload limits the check to one online service. The subdomain identity
            ' returned by the procedure is not passed back to the caller.
            spresult = Helm4DB.CheckSubDomainExists(sqlconn, OnlineServiceId, Name, subDomainExists, subDomainId)

            '
            ' At this point, the stored procedure CheckSubDomainExists has executed. Let's
            ' check its return value to determine whether or not we had success.
            '
            If (spresult = 0) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Exists", "The stored procedure CheckSubDomainExists executed successfully.")
                response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=CheckSubDomainExists")
            End If

        Catch ex As SqlException
            '
            ' An unexpected error occured, or the account is in the wrong state.
            '
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Exists", "The stored procedure CheckSubDomainExists failed with the following exceptions...")

            response.SetResponse(ResponseStatus.Failed, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=CheckSubDomainExists")

            For Each err As SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Exists", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
            Next

            response.AdvancedErrors = String.Format("An exception occurred while attempting to check for a Sub Domain: {0}", ex.StackTrace)
            Throw
        Finally
            If (reader IsNot Nothing) Then
                reader.Dispose()
            End If

            If (sqlconn.State = System.Data.ConnectionState.Open) Then
                sqlconn.Close()
                sqlconn.Dispose()
            End If
        End Try

        ' False is returned when the name is free. A SqlException is logged and then passed
        ' on to the caller.
        Return subDomainExists

    End Function

    ' Name:        Exists
    ' Abstract:    Checks to see if a subdomain is already defined in the database.
    '              if so, returns true, otherwise false.
    Friend Shared Function Exists(ByVal Name As String) As Boolean

        Dim response As New Result()
        Dim spresult As Integer
        Dim sqlconn As New SqlConnection()
        Dim subDomainId As Integer
        Dim reader As IDataReader = Nothing
        Dim subDomainExists As Boolean = False

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Exists", "Attempting to determine if a Sub Domain exists on the database.")

        sqlconn.ConnectionString = Data.HelmData.GetInstance().GetConnStr()

        '
        ' Everything is ready, attempt to execute the stored procedure
        ' (CheckSubDomainExists).
        '
        Try
            sqlconn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Exists", String.Format("Executing stored procedure CheckSubDomainExists2 with parameters (@Name: {0}).", Name))
            ' This overload checks the name across all online services, as the
            ' CheckSubDomainExists2 text in the log shows.
            spresult = Helm4DB.CheckSubDomainExists(sqlconn, Name, subDomainExists, subDomainId)

            '
            ' At this point, the stored procedure CheckSubDomainExists has executed. Let's
            ' check its return value to determine whether or not we had success.
            '
            If (spresult = 0) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Exists", "The stored procedure CheckSubDomainExists2 executed successfully.")
                response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=CheckSubDomainExists")
            End If

        Catch ex As SqlException
            '
            ' An unexpected error occured, or the account is in the wrong state.
            '
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Exists", "The stored procedure CheckSubDomainExists2 failed with the following exceptions...")

            response.SetResponse(ResponseStatus.Failed, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=CheckSubDomainExists")

            For Each err As SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Exists", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
            Next

            response.AdvancedErrors = String.Format("An exception occurred while attempting to check for a Sub Domain: {0}", ex.StackTrace)
            Throw
        Finally
            If (reader IsNot Nothing) Then
                reader.Dispose()
            End If

            If (sqlconn.State = System.Data.ConnectionState.Open) Then
                sqlconn.Close()
                sqlconn.Dispose()
            End If
        End Try

        Return subDomainExists

    End Function

    ' Name:        Save
    ' Abstract:    Saves a Sub Domain to the database. A new Sub Domain is
    '              added, a dirty one is updated, any other is left as it is.
    Friend Function Save(ByRef SubDomainRef As SubDomain) As Result

        Dim response As New Result()
        Dim spresult As Integer
        Dim errorCodeID As Integer
        Dim sqlconn As New SqlConnection()
        Dim sb As New StringBuilder()

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save Sub Domain data to the database.")

        '
        ' If the Sub Domain is new, we'll want to create. Else,
        ' update.
        '
        If SubDomainRef.IsNew Then
            ' Save runs exactly one of two procedures. SubDomainAdd runs for a new object and
            ' SubDomainUpdate for a dirty one. An object that is neither touches no database.
            sqlconn.ConnectionString = Data.HelmData.GetInstance().GetConnStr()

            Try
                Dim subDomainId As Integer
                ' The builder only formats the parameter list for the debug log. The procedure
                ' receives the values directly.
                sb.AppendFormat("(@DomainId: {0}, @Name: {1}, ", SubDomainRef.DomainId, SubDomainRef.Name)
                sb.AppendFormat("@CreationDate: {0})", SubDomainRef.CreationDateUTC.Ticks)

                '
                ' Everything is ready, attempt to execute the stored procedure
                ' (SubDomainAdd).
                '
                sqlconn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure SubDomainAdd with parameters {0}.", sb.ToString()))
                ' The creation date is sent as ticks, the same unit GetSubDomain reads back.
                ' The identity the database assigns comes out through subDomainId.
                spresult = Helm4DB.SubDomainAdd( _
                        sqlconn, _
                        SubDomainRef.DomainId, _
                        SubDomainRef.Name, _
                        SubDomainRef.CreationDateUTC.Ticks, _
                        subDomainId, _
                        errorCodeID)

                '
                ' At this point, the stored procedure SubDomainAdd has executed. Let's
                ' check its return value to determine whether or not we had success.
                '
                If (spresult = 0) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure SubDomainAdd executed successfully.")
                    response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=SubDomainAdd")
                    ' On success the result's integer carries the new identity. This is the
                    ' way a caller learns the database key of an added record.
                    response.SetInteger(subDomainId)

                    '
                    ' Update business object
                    '
                    SubDomainRef.IsNew = False
                    ' The flags are cleared only when the procedure returns 0. On any other
                    ' outcome the object stays new, so a later Save will try the add again.
                    SubDomainRef.IsDirty = False
                End If

            Catch ex As SqlException
                '
                ' An unexpected error occured, or the domain is in the wrong state.
                '
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure SubDomainAdd failed with the following exceptions...")

                response.SetResponse(ResponseStatus.Failed, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=SubDomainAdd")

                For Each err As SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
                Next

                response.AdvancedErrors = String.Format("An exception occurred while attempting to add a Sub Domain: {0}", ex.StackTrace)
            Finally

                If (sqlconn.State = System.Data.ConnectionState.Open) Then
                    sqlconn.Close()
                    sqlconn.Dispose()
                End If
            End Try
        Else
            '
            ' Don't save if the business object isn't dirty.
            '
            If SubDomainRef.IsDirty Then
                ' The last-modified date is sent as the object currently holds it. This method
                ' does not refresh it before the update.
                sqlconn.ConnectionString = Data.HelmData.GetInstance().GetConnStr()

                Try
                    sb.AppendFormat("(@SubDomainId: {0}, @DomainId: {1}, ", SubDomainRef.SubDomainId, SubDomainRef.DomainId)
                    sb.AppendFormat("@Name: {0}, @LastModifiedDate: {1})", SubDomainRef.Name, SubDomainRef.LastModifiedDateUTC.Ticks)

                    '
                    ' Everything is ready, attempt to execute the stored procedure
                    ' (SubDomainUpdate).
                    '
                    sqlconn.Open()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure SubDomainUpdate with parameters {0}.", sb.ToString()))
                    spresult = Helm4DB.SubDomainUpdate( _
                            sqlconn, _
                            SubDomainRef.SubDomainId, _
                            SubDomainRef.DomainId, _
                            SubDomainRef.Name, _
                            SubDomainRef.LastModifiedDateUTC.Ticks, _
                            errorCodeID)
                    '
                    ' At this point, the stored procedure SubDomainUpdate has executed. Let's
                    ' check its return value to determine whether or not we had success.
                    '
                    If (spresult = 0) Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure SubDomainUpdate executed successfully.")
                        response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=SubDomainUpdate")
                        ' For an update the integer carries the existing identity, so add and
                        ' update results can be read the same way.
                        response.SetInteger(SubDomainRef.SubDomainId)

                        '
                        ' Update business object
                        '
                        SubDomainRef.IsNew = False
                        ' As with the add, the dirty flag is cleared only on a 0 return. A
                        ' failed update leaves the object marked for another save.
                        SubDomainRef.IsDirty = False
                    End If

                Catch ex As SqlException
                    '
                    ' An unexpected error occured, or the sub domain is in the wrong state.
                    '
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure SubDomainUpdate failed with the following exceptions...")

                    response.SetResponse(ResponseStatus.Failed, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=SubDomainUpdate")

                    For Each err As SqlError In ex.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
                    Next

                    response.AdvancedErrors = String.Format("An exception occurred while attempting to update a Sub Domain: {0}", ex.StackTrace)
                Finally
                    If (sqlconn.State = System.Data.ConnectionState.Open) Then
                        sqlconn.Close()
                        sqlconn.Dispose()
                    End If
                End Try
            End If
        End If

        ' For an object that is neither new nor dirty, this returns a Result with no status
        ' set and no database call made.
        Return response

    End Function

    ' Name:        Delete
    ' Abstract:    Purges a sub domain in the database.
    ' Warning:     Calling this method is equivalent to permanently removing a sub domain 
    '              from the platform. If the desired result is achived, there is no
    '              way to revert the modification.
    Friend Function Delete(ByRef SubDomainRef As SubDomain) As Result

        Dim response As New Result()
        Dim spresult As Integer
        Dim errorCodeID As Integer
        Dim sqlconn As New SqlConnection()

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete a Sub Domain from the database.")

        sqlconn.ConnectionString = Data.HelmData.GetInstance().GetConnStr()

        '
        ' Everything is ready, attempt to execute the stored procedure
        ' (SubDomainDelete).
        '
        Try
            sqlconn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Executing stored procedure SubDomainDelete with parameters (@SubDomainId: {0}).", SubDomainRef.SubDomainId))
            ' Only SubDomainId is sent. The object's flags and fields are left untouched, so a
            ' deleted object still looks saved to its holder.
            spresult = Helm4DB.SubDomainDelete(sqlconn, SubDomainRef.SubDomainId, errorCodeID)

            '
            ' At this point, the stored procedure SubDomainDelete has executed. Let's
            ' check its return value to determine whether or not we had success.
            '
            If (spresult = 0) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure SubDomainDelete executed successfully.")
                response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=SubDomainDelete")
                ' The deleted identity is echoed back in the result, the same way Save reports
                ' the identity it worked on.
                response.SetInteger(SubDomainRef.SubDomainId)
            End If

        Catch ex As SqlException
            '
            ' An unexpected error occured this is not a friendly thing to do.
            '
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure SubDomainDelete failed with the following exceptions...")

            response.SetResponse(ResponseStatus.Failed, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=SubDomainDelete")

            For Each err As SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
            Next

            response.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Sub Domain: {0}", ex.StackTrace)
        Finally
            If (sqlconn.State = System.Data.ConnectionState.Open) Then
                sqlconn.Close()
                sqlconn.Dispose()
            End If
        End Try

        Return response

    End Function

#End Region

End Class
