' Holds the application's permissions in a typed collection and reads permissions and permission
' categories from the database through one shared engine. The collection's Entry property looks a
' permission up by id and, on a miss, asks the engine to read it from the database, then keeps it
' by adding it to the collection. Each engine read opens its own SQL connection from the shared
' connection string, calls one stored procedure wrapper, maps the rows into model objects, and
' reports the outcome through a Result instead of throwing on SQL errors. The engine also answers
' permission checks, either against the principal on the current thread or by walking up an
' account's chain of parents.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

''' <summary>
''' The app permission collection
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class PermissionCollection
    Inherits HelmObjectList(Of Permission)

    ''' <summary>
    ''' Component tag passed to every log call made by this class.
    ''' </summary>
    Private Const ClassName As String = "PermissionCollection"

    ''' <summary>
    ''' Friend, so only code in this assembly creates collections, as the filter helpers and the
    ''' constructor calls below do.
    ''' </summary>
    Friend Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

#Region " Public Properties "

    ''' <summary>
    ''' Shadows the base indexer so callers get a typed Permission by position without casting; the
    ''' value comes straight from the base list.
    ''' </summary>
    Default Public Shadows ReadOnly Property Item(Index As Integer) As Permission
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

#End Region

#Region " Properties "

    ''' <summary>
    ''' Lookup by id that fills the collection as it goes: a hit returns the held object, a miss
    ''' goes to the database and keeps what it finds. Returns Nothing when neither the collection
    ''' nor the database has the id.
    ''' </summary>
    Public ReadOnly Property Entry(PermissionId As Integer) As Permission
        Get
            Dim retVal As Permission = Nothing

            Try
                ' Contains hands the match back through retVal, so a hit returns the held object
                ' with no database access.
                If Not Contains(PermissionId, retVal) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", $"Permission Id {PermissionId} is not in the collection. Attempting to retrieve the Permission from the database.")
                    ' GetPermission reports success even when the procedure returns no row,
                    ' leaving retVal Nothing; so both checks below are needed before adding. For
                    ' example, an id with no row gives Success with Nothing, nothing is added and
                    ' Nothing is returned.
                    Dim result As Result = PermissionEngine.GetInstance().GetPermission(PermissionId, retVal)
                    If result.Status = ResponseStatus.Success AndAlso retVal IsNot Nothing Then
                        Add(retVal)
                    End If
                End If
            Catch ex As Exception
                ' Every exception is logged and swallowed here, including non-SQL ones that
                ' GetPermission lets through; the property then returns whatever retVal held at
                ' that point.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", $"The exception {ex.Message} occurred while attempting to retrieve the Permission Id {PermissionId} from the collection.")
            End Try

            Return retVal
        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Looks the id up through the base list's string-based Contains, so 42 is searched as "42";
    ''' the ByRef argument goes through to that lookup, which Entry relies on to get the match back.
    ''' </summary>
    Public Overloads Function Contains(PermissionId As Integer, ByRef PermissionRef As Permission) As Boolean
        Return MyBase.Contains(PermissionId.ToString(), PermissionRef)
    End Function

    ''' <summary>
    ''' Linear scan by name that stops at the first match. String.Compare with ignoreCase False is
    ''' case-sensitive, so "Admin" and "admin" do not match; an empty collection returns False.
    ''' </summary>
    Public Overloads Function Contains(PermissionName As String) As Boolean
        Dim retval As Boolean = False

        For Each p As Permission In Me
            If String.Compare(p.Name, PermissionName, False) = 0 Then
                retval = True
                Exit For
            End If
        Next

        Return retval
    End Function

    ''' <summary>
    ''' Same id-to-text conversion as the overload above, without handing back the match.
    ''' </summary>
    Public Overloads Function Contains(PermissionId As Integer) As Boolean
        Return MyBase.Contains(PermissionId.ToString())
    End Function

    ''' <summary>
    ''' Builds a filter with one equality criterion on CategoryId, compared as text, and lets the
    ''' base Filter fill a new collection; this collection is left as it is. CheckAccountPermission
    ''' uses it to test a name against one category only.
    ''' </summary>
    Friend Function GetByCategory(CategoryId As Integer) As PermissionCollection
        Dim filter As New HelmCollectionFilter()
        Dim recordSet As New PermissionCollection()
        filter.Criteria.Add(New HelmCollectionFilterCriteria("CategoryId", FilterOperators.Equals, CategoryId.ToString()))
        Me.Filter(filter, recordSet)
        Return recordSet
    End Function

    ''' <summary>
    ''' Same filter approach on Name. When several entries match, the first in recordSet wins; no
    ''' match returns Nothing instead of throwing.
    ''' </summary>
    Friend Function GetByName(Name As String) As Permission
        Dim filter As New HelmCollectionFilter()
        Dim recordSet As New PermissionCollection()
        filter.Criteria.Add(New HelmCollectionFilterCriteria("Name", FilterOperators.Equals, Name))
        Me.Filter(filter, recordSet)
        If recordSet.Count = 0 Then
            Return Nothing
        End If
        Return recordSet(0)
    End Function

    ''' <summary>
    ''' Returns a list objects that are permitted to the target account
    ''' </summary>
    ''' <param name="targetAccount">the target account</param>
    ''' <returns></returns>
    Public Function AvalilableForAccount(ByRef targetAccount As Account) As PermissionCollection
        ' The result is a new collection; this one is only read. Order follows this collection,
        ' and an empty collection gives an empty result.
        Dim availablePermissions As New PermissionCollection()
        Dim engineRef As PermissionEngine = PermissionEngine.GetInstance()

        For Each perm As Permission In Me
            ' The test is by name through the account's primary login, so two entries sharing a
            ' name are both kept or both dropped.
            If targetAccount.PrimaryLogin.HasPermission(perm.Name) Then
                availablePermissions.Add(perm)
            End If
        Next

        Return availablePermissions
    End Function

#End Region

End Class

''' <summary>
''' Provides access to data store operations for app permissions and permission categories.
''' Also provides operations to perform permission checks where appropriate .
''' </summary>
''' <remarks></remarks>
Friend NotInheritable Class PermissionEngine

    ''' <summary>
    ''' Component tag passed to every log call made by the engine.
    ''' </summary>
    Private Const ClassName As String = "PermissionEngine"
    ''' <summary>
    ''' The one instance handed out by GetInstance, created on first request and kept for the rest
    ''' of the run.
    ''' </summary>
    Private Shared _engine As PermissionEngine

#Region " Constructors "

    ''' <summary>
    ''' Private so instances come only from GetInstance.
    ''' </summary>
    Private Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Returns an instance of the engine
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Implements the Singleton pattern</remarks>
    Friend Shared Function GetInstance() As PermissionEngine
        ' Created on the first call only; later calls return the same object.
        If _engine Is Nothing Then
            _engine = New PermissionEngine()
        End If

        Return _engine
    End Function

#Region " Permission Methods "

    ''' <summary>
    ''' Retrieves an app permission
    ''' </summary>
    ''' <param name="PermissionId">the permission identifier</param>
    ''' <param name="PermissionRef">reference to the permission model object</param>
    ''' <returns>result object</returns>
    ''' <remarks></remarks>
    ''' <exception cref="Exception">generic exception</exception>
    Friend Function GetPermission(PermissionId As Integer, ByRef PermissionRef As Permission) As Result
        ' The result gets a response only when the procedure returns 0 or throws a SqlException;
        ' any other return code hands back the Result as constructed.
        Dim result As New Result()
        Dim connRef As New System.Data.SqlClient.SqlConnection()
        Dim dataRef As System.Data.IDataReader = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetPermission", "Attempting to retrieve a Permission from the database.")
        ' The connection string is fetched on each call, and each method owns and releases its own
        ' connection.
        connRef.ConnectionString = Data.HelmData.GetInstance().GetConnStr()

        Try
            Dim intRetVal As Integer = 0
            connRef.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetPermission", $"Executing stored procedure PermissionGet with parameters (@PermissionId: {PermissionId}).")
            ' The wrapper returns a status code and passes the reader back through dataRef.
            intRetVal = Helm4DB.PermissionGet(connRef, PermissionId, dataRef)

            ' Only a zero return code leads to reading rows.
            If intRetVal = 0 Then
                ' Reads at most one row; when there is none, PermissionRef keeps the value the
                ' caller passed in and success is still reported.
                If dataRef.Read() Then
                    ' Columns are cast directly. The two date columns hold tick counts turned into
                    ' UTC DateTime values, so a stored 0 becomes DateTime.MinValue with Kind Utc.
                    PermissionRef = New Permission(CInt(dataRef("PermissionId")), CStr(dataRef("Name")), CStr(dataRef("FriendlyName")), CStr(dataRef("Description")), CInt(dataRef("CategoryId")), New DateTime(CLng(dataRef("CreationDate")), DateTimeKind.Utc), New DateTime(CLng(dataRef("LastModifiedDate")), DateTimeKind.Utc))
                    dataRef.Close()
                End If

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetPermission", "The stored procedure PermissionGet executed successfully.")
                result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PermissionGet")
            End If
        Catch ex As System.Data.SqlClient.SqlException
            ' Only SqlException is caught; any other exception, such as a failed cast of a column,
            ' goes to the caller after the Finally block runs.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetPermission", "The stored procedure PermissionGet failed with the following exceptions...")
            result.SetResponse(ResponseStatus.DataFailure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PermissionGet")

            ' One SqlException can carry several errors, so each is logged on its own.
            For Each sqlerr As System.Data.SqlClient.SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetPermission", $"Procedure: {sqlerr.Procedure}, Error Number: {sqlerr.Number}, Message: {sqlerr.Message}.")
            Next

            ' The id and stack trace go into AdvancedErrors so the caller can log or show the
            ' failure details.
            result.AdvancedErrors = $"An exception occurred while attempting to retrieve a Permission (Permission Id: {PermissionId}): {ex.StackTrace}"
        Finally
            ' The reader is disposed whenever the wrapper assigned one, whether or not it was
            ' closed above.
            If dataRef IsNot Nothing Then
                dataRef.Dispose()
            End If

            ' The connection is closed and disposed only when it is still open at this point.
            If connRef.State = System.Data.ConnectionState.Open Then
                connRef.Close()
                connRef.Dispose()
            End If
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Retrieves all permissions
    ''' </summary>
    ''' <param name="PermissionsRef">reference to the permissions collection object</param>
    ''' <returns>result object</returns>
    ''' <remarks></remarks>
    ''' <exception cref="Exception">Generic exception</exception>
    Friend Function GetPermissions(ByRef PermissionsRef As PermissionCollection) As Result
        ' Appends each returned row to the caller's collection; entries already there are not
        ' removed first.
        Dim result As New Result()
        Dim connRef As New System.Data.SqlClient.SqlConnection()
        Dim dataRef As System.Data.IDataReader = Nothing
        ' Reassigned on each row to a new Permission, so each added item is its own object.
        Dim permissionRef As Permission = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetPermissions", "Attempting to retrieve Permissions from the database.")
        connRef.ConnectionString = Data.HelmData.GetInstance().GetConnStr()

        Try
            Dim intRetVal As Integer = 0
            connRef.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetPermissions", "Executing stored procedure PermissionsGet with no parameters.")
            intRetVal = Helm4DB.PermissionsGet(connRef, dataRef)

            If intRetVal = 0 Then
                ' Reads until the reader runs out; zero rows leaves the collection unchanged and
                ' still reports success.
                While dataRef.Read()
                    permissionRef = New Permission(CInt(dataRef("PermissionId")), CStr(dataRef("Name")), CStr(dataRef("FriendlyName")), CStr(dataRef("Description")), CInt(dataRef("CategoryId")), New DateTime(CLng(dataRef("CreationDate")), DateTimeKind.Utc), New DateTime(CLng(dataRef("LastModifiedDate")), DateTimeKind.Utc))
                    PermissionsRef.Add(permissionRef)
                End While

                ' Closed after the loop; the Finally block disposes it as well.
                dataRef.Close()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetPermissions", "The stored procedure PermissionsGet executed successfully.")
                result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PermissionsGet")
            End If
        Catch ex As System.Data.SqlClient.SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetPermissions", "The stored procedure PermissionsGet failed with the following exceptions...")
            result.SetResponse(ResponseStatus.DataFailure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PermissionsGet")

            For Each sqlerr As System.Data.SqlClient.SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetPermissions", $"Procedure: {sqlerr.Procedure}, Error Number: {sqlerr.Number}, Message: {sqlerr.Message}.")
            Next

            result.AdvancedErrors = $"An exception occurred while attempting to retrieve Permissions: {ex.StackTrace}"
        Finally
            If dataRef IsNot Nothing Then
                dataRef.Dispose()
            End If

            If connRef.State = System.Data.ConnectionState.Open Then
                connRef.Close()
                connRef.Dispose()
            End If
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Retrieves an app permission category
    ''' </summary>
    ''' <param name="CategoryId">the permission category identifier</param>
    ''' <param name="PermissionCategoryRef">reference to the permission category model object</param>
    ''' <returns>result object</returns>
    ''' <remarks></remarks>
    ''' <exception cref="Exception">generic exception</exception>
    Friend Function GetCategory(CategoryId As Integer, ByRef PermissionCategoryRef As PermissionCategory) As Result
        ' Same flow as GetPermission, but builds a PermissionCategory from its own column set: id,
        ' name, description and the two tick-count dates.
        Dim result As New Result()
        Dim connRef As New System.Data.SqlClient.SqlConnection()
        Dim dataRef As System.Data.IDataReader = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetCategory", "Attempting to retrieve a Permission Category from the database.")
        connRef.ConnectionString = Data.HelmData.GetInstance().GetConnStr()

        Try
            Dim intRetVal As Integer = 0
            connRef.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetCategory", $"Executing stored procedure PermissionCategoryGet with parameters (@CategoryId: {CategoryId}).")
            intRetVal = Helm4DB.PermissionCategoryGet(connRef, CategoryId, dataRef)

            If intRetVal = 0 Then
                ' At most one row is read; with none, PermissionCategoryRef keeps the caller's
                ' value and success is still reported.
                If dataRef.Read() Then
                    PermissionCategoryRef = New PermissionCategory(CInt(dataRef("CategoryId")), CStr(dataRef("Name")), CStr(dataRef("Description")), New DateTime(CLng(dataRef("CreationDate")), DateTimeKind.Utc), New DateTime(CLng(dataRef("LastModifiedDate")), DateTimeKind.Utc))
                    dataRef.Close()
                End If

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetCategory", "The stored procedure PermissionCategoryGet executed successfully.")
                result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PermissionCategoryGet")
            End If
        Catch ex As System.Data.SqlClient.SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetCategory", "The stored procedure PermissionCategoryGet failed with the following exceptions...")
            result.SetResponse(ResponseStatus.DataFailure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PermissionCategoryGet")

            For Each sqlerr As System.Data.SqlClient.SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetCategory", $"Procedure: {sqlerr.Procedure}, Error Number: {sqlerr.Number}, Message: {sqlerr.Message}.")
            Next

            result.AdvancedErrors = $"An exception occurred while attempting to retrieve a Permission Category (Category Id: {CategoryId}): {ex.StackTrace}"
        Finally
            If dataRef IsNot Nothing Then
                dataRef.Dispose()
            End If

            If connRef.State = System.Data.ConnectionState.Open Then
                connRef.Close()
                connRef.Dispose()
            End If
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Retrieves all permissions grated to an account role
    ''' </summary>
    ''' <param name="PermissionsRef">reference to the permissions collection object</param>
    ''' <returns>result object</returns>
    ''' <remarks></remarks>
    ''' <exception cref="Exception">Generic exception</exception>
    Friend Function GetAccountRolePermissions(AccountRoleId As Integer, ByRef PermissionsRef As PermissionCollection) As Result
        ' Same flow as GetPermissions, limited by the procedure to the given account role, and
        ' appended to the caller's collection without clearing it.
        Dim result As New Result()
        Dim connRef As New System.Data.SqlClient.SqlConnection()
        Dim dataRef As System.Data.IDataReader = Nothing
        Dim permissionRef As Permission = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountRolePermissions", "Attempting to retrieve an Account Roles' Permissions from the database.")
        connRef.ConnectionString = Data.HelmData.GetInstance().GetConnStr()

        Try
            Dim intRetVal As Integer = 0
            connRef.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountRolePermissions", $"Executing stored procedure AccountRolePermissionsGet with parameters (@AccountRoleId: {AccountRoleId}).")
            intRetVal = Helm4DB.AccountRolePermissionsGet(connRef, AccountRoleId, dataRef)

            If intRetVal = 0 Then
                While dataRef.Read()
                    permissionRef = New Permission(CInt(dataRef("PermissionId")), CStr(dataRef("Name")), CStr(dataRef("FriendlyName")), CStr(dataRef("Description")), CInt(dataRef("CategoryId")), New DateTime(CLng(dataRef("CreationDate")), DateTimeKind.Utc), New DateTime(CLng(dataRef("LastModifiedDate")), DateTimeKind.Utc))
                    PermissionsRef.Add(permissionRef)
                End While

                dataRef.Close()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountRolePermissions", "The stored procedure AccountRolePermissionsGet executed successfully.")
                result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountRolePermissionsGet")
            End If
        Catch ex As System.Data.SqlClient.SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountRolePermissions", "The stored procedure AccountRolePermissionsGet failed with the following exceptions...")
            result.SetResponse(ResponseStatus.DataFailure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountRolePermissionsGet")

            For Each sqlerr As System.Data.SqlClient.SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountRolePermissions", $"Procedure: {sqlerr.Procedure}, Error Number: {sqlerr.Number}, Message: {sqlerr.Message}.")
            Next

            ' Non-SQL exceptions are not caught here and reach the caller once the reader and
            ' connection have been released.
            result.AdvancedErrors = $"An exception occurred while attempting to retrieve Permissions for Account Role Id: {AccountRoleId}): {ex.StackTrace}"
        Finally
            If dataRef IsNot Nothing Then
                dataRef.Dispose()
            End If

            If connRef.State = System.Data.ConnectionState.Open Then
                connRef.Close()
                connRef.Dispose()
            End If
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Retrieves all permissions granted to a login role
    ''' </summary>
    ''' <param name="PermissionsRef">reference to the permissions collection object</param>
    ''' <returns>result object</returns>
    ''' <remarks></remarks>
    ''' <exception cref="Exception">Generic exception</exception>
    Friend Function GetLoginRolePermissions(LoginRoleId As Integer, ByRef PermissionsRef As PermissionCollection) As Result
        ' Same flow as GetAccountRolePermissions, keyed by login role id and calling the login
        ' role procedure.
        Dim result As New Result()
        Dim connRef As New System.Data.SqlClient.SqlConnection()
        Dim dataRef As System.Data.IDataReader = Nothing
        Dim permissionRef As Permission = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLoginRolePermissions", "Attempting to retrieve a Login Roles' Permissions from the database.")
        connRef.ConnectionString = Data.HelmData.GetInstance().GetConnStr()

        Try
            Dim intRetVal As Integer = 0
            connRef.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLoginRolePermissions", $"Executing stored procedure LoginRolePermissionsGet with parameters (@LoginRoleId: {LoginRoleId}).")
            intRetVal = Helm4DB.LoginRolePermissionsGet(connRef, LoginRoleId, dataRef)

            If intRetVal = 0 Then
                ' Each row becomes a new Permission added to the caller's collection; zero rows
                ' still gives success.
                While dataRef.Read()
                    permissionRef = New Permission(CInt(dataRef("PermissionId")), CStr(dataRef("Name")), CStr(dataRef("FriendlyName")), CStr(dataRef("Description")), CInt(dataRef("CategoryId")), New DateTime(CLng(dataRef("CreationDate")), DateTimeKind.Utc), New DateTime(CLng(dataRef("LastModifiedDate")), DateTimeKind.Utc))
                    PermissionsRef.Add(permissionRef)
                End While

                dataRef.Close()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLoginRolePermissions", "The stored procedure LoginRolePermissionsGet executed successfully.")
                result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginRolePermissionsGet")
            End If
        Catch ex As System.Data.SqlClient.SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetLoginRolePermissions", "The stored procedure LoginRolePermissionsGet failed with the following exceptions...")
            result.SetResponse(ResponseStatus.DataFailure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginRolePermissionsGet")

            For Each sqlerr As System.Data.SqlClient.SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetLoginRolePermissions", $"Procedure: {sqlerr.Procedure}, Error Number: {sqlerr.Number}, Message: {sqlerr.Message}.")
            Next

            result.AdvancedErrors = $"An exception occurred while attempting to retrieve Permissions for Login Role Id: {LoginRoleId}): {ex.StackTrace}"
        Finally
            If dataRef IsNot Nothing Then
                dataRef.Dispose()
            End If

            If connRef.State = System.Data.ConnectionState.Open Then
                connRef.Close()
                connRef.Dispose()
            End If
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Performs a system permission check agains the principal executing the operation
    ''' </summary>
    ''' <param name="PermissionName">the identifier of the permission to be checked</param>
    ''' <returns>boolean</returns>
    ''' <remarks></remarks>
    Friend Function CheckPermission(PermissionName As String) As Boolean
        ' Starts as False so the cast failure path below denies.
        Dim boolRetVal As Boolean = False

        Try
            ' When the CoreEngine override flag is set, the principal is never consulted and the
            ' check passes for every name.
            boolRetVal = CoreEngine.GetInstance().OverridePermissionChecks

            If Not boolRetVal Then
                ' Otherwise the principal on the current thread must be a UserPrincipal, and its
                ' HasPermission decides.
                boolRetVal = CType(System.Threading.Thread.CurrentPrincipal, UserPrincipal).HasPermission(PermissionName)
            End If
        Catch ex As InvalidCastException
            ' A principal of another type raises InvalidCastException here, which is logged and
            ' treated as denied.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CheckPermission", $"The exception {ex.Message} occurred while attempting to check a Permission.")
            boolRetVal = False
        End Try

        Return boolRetVal
    End Function


    ''' <summary>
    ''' Walks up the parent chain one account per call, and the account with no parent ends the walk
    ''' with True without its own role being checked. For example, with A under B under C, a check
    ''' on A needs A and B to hold the name, then C returns True; if B lacks it, the walk stops at B
    ''' with False and C is never visited.
    ''' </summary>
    Friend Function CheckAccountPermission(ByRef AccountRef As Account, IsAutoSignup As Boolean, PermissionName As String) As Boolean
        Dim retval As Boolean = False

        If AccountRef.HasParent Then
            ' Each account that has a parent must hold the permission in its own role before
            ' the check moves up to that parent. One account in the chain without it makes the
            ' result False. With IsAutoSignup only the category 3 subset is consulted;
            ' otherwise the full role list is tested.
            If (IsAutoSignup AndAlso AccountRef.Role.Permissions.GetByCategory(3).Contains(PermissionName)) OrElse (Not IsAutoSignup AndAlso AccountRef.Role.Permissions.Contains(PermissionName)) Then
                ' The parent's answer is passed straight back, so the first account lacking the
                ' permission decides the whole chain.
                retval = CheckAccountPermission(AccountRef.Parent, IsAutoSignup, PermissionName)
            End If
        Else
            ' An account with no parent passes for any name, including when it is the account the
            ' check started from.
            retval = True
        End If

        Return retval
    End Function

#End Region

#End Region

End Class
