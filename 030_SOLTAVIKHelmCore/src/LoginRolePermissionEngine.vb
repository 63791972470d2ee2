' Adds and removes the links between login roles and permissions in the database through three
' stored procedure calls, with SQL failures reported back as a Result rather than thrown. A single
' shared engine is reached through GetInstance and keeps no data between calls. Each method opens
' its own SqlConnection using the connection string from HelmData, runs one Helm4DB wrapper, and
' closes the connection in Finally. A wrapper return code of zero counts as success and any other
' code as an error. A SqlException becomes an error Result, and each server error inside it is
' written to the log.
#Region " Imports "

Imports System.Data.SqlClient

Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.Data

#End Region

''' <summary>
''' Instances can only be obtained through GetInstance, because the constructor is private and the
''' class cannot be inherited.
''' </summary>
Friend NotInheritable Class LoginRolePermissionEngine

#Region " Private Constants "

    ''' <summary>
    ''' Used as the class label in every log call this class makes.
    ''' </summary>
    Private Const ClassName As String = "LoginRolePermissionEngine"

#End Region

#Region " Private Shared Members "

    ''' <summary>
    ''' The one shared engine, created on first use by GetInstance. It carries no other state, so
    ''' each call depends only on its arguments and the current connection string.
    ''' </summary>
    Private Shared _engine As LoginRolePermissionEngine

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Private so that code outside the class cannot create extra engines; the only creator is
    ''' GetInstance.
    ''' </summary>
    Private Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

#End Region

#Region " Public Shared Methods "

    ''' <summary>
    ''' Creates the engine on the first call and returns that same object on every later call.
    ''' </summary>
    Friend Shared Function GetInstance() As LoginRolePermissionEngine

        If _engine Is Nothing Then
            _engine = New LoginRolePermissionEngine()
        End If

        Return _engine

    End Function

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Links one permission to one login role through LoginRolePermissionAdd. The status of the
    ''' returned Result tells the caller whether the link was stored.
    ''' </summary>
    Friend Function Save(ByVal PermissionId As Integer, _
                         ByVal LoginRoleId As Integer) As Result

        'Create the output value for the stored procedure.
        Dim outputValue As Integer

        'Create a Result object.
        Dim actionResult As New Result()

        'Create a connection object.
        Dim conn As New SqlConnection()

        'Create a date object for the current time.
        Dim updateTime As DateTime = DateTime.UtcNow

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Login Role Permission data to the database.")

        'Retrieve the connection string.
        conn.ConnectionString = HelmData.GetInstance().GetConnStr()

        ' Only SqlException is caught below. Any other exception still runs the Finally block and
        ' then propagates to the caller.
        Try

            'Open the connection.
            conn.Open()

            'Call the stored procedure to create a record.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure LoginRolePermissionAdd with parameters (@PermissionId: {0}, @LoginRoleId: {1}).", PermissionId, LoginRoleId))

            ' The update time is the UTC moment captured when the method started, passed as
            ' DateTime ticks of 100 nanoseconds each. A call made one second later would pass
            ' 10,000,000 more ticks.
            Dim retVal As Integer = Helm4DB.LoginRolePermissionAdd(conn, PermissionId, LoginRoleId, updateTime.Ticks, outputValue)

            ' Only a return code of exactly zero is success. Any other value, positive or
            ' negative, is logged with its number and reported as an error.
            If (retVal = 0) Then

                'The stored procedure LoginRolePermissionAdd executed successfully. 
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure LoginRolePermissionAdd executed successfully.")

                ' The stored procedure name is attached to the response as a name=value detail, so
                ' the caller can tell which operation produced it.
                actionResult.SetResponse(ResponseStatus.Success, _
                                   2, _
                                   "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                   "storedprocedurename=LoginRolePermissionAdd")

            Else

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The stored procedure LoginRolePermissionAdd returned {0}.", retVal))

                ' Uses the same response identifiers as the success branch but with Error status,
                ' so callers must check Status rather than the identifiers.
                actionResult.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginRolePermissionAdd")

            End If

        Catch sqlParent As SqlException

            'The stored procedure LoginRolePermissionAdd failed with the following exceptions.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure LoginRolePermissionAdd failed with the following exceptions...")

            ' The Result is marked as an error before the server errors are logged, so the
            ' returned value does not depend on how many errors the exception holds.
            actionResult.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginRolePermissionAdd")

            'Loop through each error in the collection and write the details to the log.
            For Each sqlChild As SqlError In sqlParent.Errors
                ' One SqlException can carry several SqlError entries from the server. Each one is
                ' logged with its procedure, number and message.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlChild.Procedure, sqlChild.Number, sqlChild.Message))
            Next

            ' The caller receives only the stack trace in AdvancedErrors; the server error
            ' messages themselves go only to the log.
            actionResult.AdvancedErrors = String.Format("An exception occurred while attempting to save the Login Role Permission: {0}", sqlParent.StackTrace)

        Finally

            ' The close and dispose run on every path that got the connection open, including an
            ' error code or SqlException from the stored procedure.
            If (conn.State = ConnectionState.Open) Then
                conn.Close()
                conn.Dispose()
            End If

        End Try

        Return actionResult

    End Function

    ''' <summary>
    ''' Removes the single link between the given permission and login role through
    ''' LoginRolePermissionDelete. Unlike Save, no timestamp is passed.
    ''' </summary>
    Friend Function Delete(ByVal PermissionId As Integer, _
                           ByVal LoginRoleId As Integer) As Result

        'Create the output value for the stored procedure.
        Dim outputValue As Integer

        'Create a Result object.
        Dim actionResult As New Result()

        'Create a connection object.
        Dim conn As New SqlConnection()

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete Login Role Permission data from the database.")

        'Retrieve the connection string.
        conn.ConnectionString = HelmData.GetInstance().GetConnStr()

        Try

            'Open the connection.
            conn.Open()

            'Call the stored procedure to delete a record.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure LoginRolePermissionDelete with parameters (@PermissionId: {0}, @LoginRoleId: {1}).", PermissionId, LoginRoleId))

            ' Only this call is inside the success test below. The connection is opened, used for
            ' this one procedure, and closed in Finally.
            Dim retVal As Integer = Helm4DB.LoginRolePermissionDelete(conn, PermissionId, LoginRoleId, outputValue)

            If (retVal = 0) Then

                'The stored procedure LoginRolePermissionDelete executed successfully. 
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure LoginRolePermissionDelete executed successfully.")

                actionResult.SetResponse(ResponseStatus.Success, _
                           2, _
                           "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                           "storedprocedurename=LoginRolePermissionDelete")

            Else

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The stored procedure LoginRolePermissionDelete returned {0}.", retVal))

                actionResult.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginRolePermissionDelete")

            End If

        Catch sqlParent As SqlException

            'The stored procedure LoginRolePermissionDelete failed with the following exceptions.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure LoginRolePermissionDelete failed with the following exceptions...")

            actionResult.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginRolePermissionDelete")

            'Loop through each error in the collection and write the details to the log.
            For Each sqlChild As SqlError In sqlParent.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlChild.Procedure, sqlChild.Number, sqlChild.Message))
            Next

            actionResult.AdvancedErrors = String.Format("An exception occurred while attempting to delete the Login Role Permission: {0}", sqlParent.StackTrace)

        Finally

            If (conn.State = ConnectionState.Open) Then
                conn.Close()
                conn.Dispose()
            End If

        End Try

        Return actionResult

    End Function

    ''' <summary>
    ''' Removes every permission link held by one login role through LoginRolePermissionsDelete. The
    ''' permission id is not needed because the role id alone selects the rows.
    ''' </summary>
    Friend Function DeleteAll(ByVal LoginRoleId As Integer) As Result

        'Create the output value for the stored procedure.
        Dim outputValue As Integer

        'Create a Result object.
        Dim actionResult As New Result()

        'Create a connection object.
        Dim conn As New SqlConnection()

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", "Attempting to delete Login Role Permissions data from the database.")

        'Retrieve the connection string.
        conn.ConnectionString = HelmData.GetInstance().GetConnStr()

        Try

            'Open the connection.
            conn.Open()

            'Call the stored procedure to delete the records.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", String.Format("Executing stored procedure LoginRolePermissionsDelete with parameters (@LoginRoleId: {0}).", LoginRoleId))

            ' The result handling below matches Save and Delete: zero is success, and anything
            ' else, or a SqlException, gives an error Result.
            Dim retVal As Integer = Helm4DB.LoginRolePermissionsDelete(conn, LoginRoleId, outputValue)

            If (retVal = 0) Then

                'The stored procedure LoginRolePermissionsDelete executed successfully. 
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", "The stored procedure LoginRolePermissionsDelete executed successfully.")

                actionResult.SetResponse(ResponseStatus.Success, _
                           2, _
                           "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                           "storedprocedurename=LoginRolePermissionsDelete")

            Else

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", String.Format("The stored procedure LoginRolePermissionsDelete returned {0}.", retVal))

                actionResult.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginRolePermissionsDelete")

            End If

        Catch sqlParent As SqlException

            'The stored procedure LoginRolePermissionsDelete failed with the following exceptions.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", "The stored procedure LoginRolePermissionsDelete failed with the following exceptions...")

            actionResult.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginRolePermissionsDelete")

            'Loop through each error in the collection and write the details to the log.
            For Each sqlChild As SqlError In sqlParent.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAll", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlChild.Procedure, sqlChild.Number, sqlChild.Message))
            Next

            ' The message here is plural, which separates a failed bulk delete from a single
            ' Delete failure in AdvancedErrors.
            actionResult.AdvancedErrors = String.Format("An exception occurred while attempting to delete the Login Role Permissions: {0}", sqlParent.StackTrace)

        Finally

            If (conn.State = ConnectionState.Open) Then
                conn.Close()
                conn.Dispose()
            End If

        End Try

        Return actionResult

    End Function

#End Region

End Class
