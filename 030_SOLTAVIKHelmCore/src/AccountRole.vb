' Represents one account role and its editable name, description, public flag and template name,
' and keeps role changes behind permission checks. Property setters change a field only when the
' value differs and, except for Template, only when the UpdateAccount check passes; any accepted
' change sets IsDirty for a later Save. The related permissions, accounts, plans and extra
' features are each loaded once through their engine on first access and cached after that.
' AssignPermission and RevokePermission write to the store first and update the cached Permissions
' collection only after success. Save and Delete run the base version first and continue only if
' it succeeds, and every operation reports through a Result instead of throwing.
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

''' <summary>
''' This class implements an Account Role object.
''' </summary>
Public NotInheritable Class AccountRole
    Inherits HelmDataObject

    ''' <summary>
    ''' Passed as the class argument of every Log call in this class so its entries can be told
    ''' apart from other classes'.
    ''' </summary>
    Private Const ClassName As String = "AccountRole"
    ''' <summary>
    ''' A value of -1 marks a role that has not been stored yet. Save replaces this field with the
    ''' id the engine returns, so Key and the later engine calls use the stored id.
    ''' </summary>
    Private _accountRoleId As Integer
    ''' <summary>
    ''' Has no setter, so it is fixed by the constructor for the life of the object.
    ''' </summary>
    Private _accountId As Integer
    Private _name As String
    Private _description As String
    Private _isPublic As Boolean
    ''' <summary>
    ''' Exposed through Template, whose setter marks the object dirty on any change without the
    ''' UpdateAccount check used by Name, Description and IsPublic.
    ''' </summary>
    Private _templateName As String
    ''' <summary>
    ''' These four caches stay Nothing until their property is first read, and this class never
    ''' resets them. A collection read before Save therefore stays tied to the role id that was
    ''' current at that first read.
    ''' </summary>
    Private _accounts As AccountCollection = Nothing
    Private _accountRolePermissions As PermissionCollection = Nothing
    Private _plans As PlanCollection = Nothing
    Private _extraFeatures As ExtraFeatureCollection = Nothing

    ''' <summary>
    ''' Creates a new instance of the class.
    ''' </summary>
    Friend Sub New(ByVal AccountRoleId As Integer, ByVal AccountId As Integer, ByVal Name As String, _
                    ByVal Description As String, ByVal IsPublic As Boolean, ByVal TemplateName As String, _
                    ByVal CreationDate As DateTime, ByVal LastModifiedDate As DateTime)

        ' The base class receives the creation and last-modified dates; this class only writes
        ' LastModifiedDateUTC, in Save.
        MyBase.New(CreationDate, LastModifiedDate)

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        _accountRoleId = AccountRoleId
        _accountId = AccountId
        _name = Name
        _description = Description
        _isPublic = IsPublic
        _templateName = TemplateName

        ' Only the exact id -1 makes the role new. For example, GetPredefinedRoles passes ids
        ' counting up from Integer.MinValue, so those template roles are not new.
        IsNew = (_accountRoleId = -1)

    End Sub

    ''' <summary>
    ''' Gets the Account Role Id property.
    ''' </summary>
    Public ReadOnly Property AccountRoleId() As Integer
        Get
            Return _accountRoleId
        End Get
    End Property

    ''' <summary>
    ''' Gets the Account Id property.
    ''' </summary>
    Public ReadOnly Property AccountId() As Integer
        Get
            Return _accountId
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the Account Role Name property.
    ''' </summary>
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            ' AndAlso skips the permission check when the value is unchanged. A denied change is
            ' dropped silently, with no error, and the object stays clean. String.Compare treats
            ' two Nothing values as equal but Nothing and "" as different, so switching between
            ' them counts as a change.
            If (String.Compare(value, _name) <> 0) AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
                _name = value
                IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Account Role Description property.
    ''' </summary>
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            ' Same rule as Name: the value must differ and UpdateAccount must pass, otherwise the
            ' assignment is silently ignored.
            If (String.Compare(value, _description) <> 0) AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
                _description = value
                IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Is Public property.
    ''' </summary>
    Public Property IsPublic() As Boolean
        Get
            Return _isPublic
        End Get
        Set(ByVal value As Boolean)
            ' A Boolean toggle follows the same gate: an unchanged value or a failed UpdateAccount
            ' check leaves both the field and IsDirty as they were.
            If (_isPublic <> value) AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
                _isPublic = value
                IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Template property. This is the name of the template related to the Account Role.
    ''' </summary>
    Public Property Template() As String
        Get
            Return _templateName
        End Get
        Set(ByVal value As String)
            ' No permission check here, so any caller can change the template name and dirty the
            ' object. Setting the same string again does nothing.
            If (String.Compare(value, _templateName) <> 0) Then
                _templateName = value
                IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets the Permission Collection property.
    ''' </summary>
    Public ReadOnly Property Permissions() As PermissionCollection
        Get
            ' The first read fills a new collection from PermissionEngine using the current role
            ' id, which is -1 for an unsaved role. Every later read calls Clean on the cached
            ' collection instead of reloading it, so entries added or removed through
            ' AssignPermission and RevokePermission are kept.
            If _accountRolePermissions Is Nothing Then
                _accountRolePermissions = New PermissionCollection
                PermissionEngine.GetInstance.GetAccountRolePermissions(_accountRoleId, _accountRolePermissions)
            Else
                _accountRolePermissions.Clean()
            End If
            Return _accountRolePermissions
        End Get
    End Property

    ''' <summary>
    ''' Gets the Account Collection property. This collection contains all Account object to which this Account Role is assigned.
    ''' </summary>
    Public ReadOnly Property Accounts() As AccountCollection
        Get
            ' Follows the same load-once pattern as Permissions. Delete reads this count to refuse
            ' removing a role that still has member accounts.
            If _accounts Is Nothing Then
                _accounts = New AccountCollection
                AccountRoleEngine.GetInstance.GetAccounts(_accountRoleId, _accounts)
            Else
                _accounts.Clean()
            End If
            Return _accounts
        End Get
    End Property

    ''' <summary>
    ''' Gets the Child Plan Collection. Accounts of this Account Role are entitled to built from this Plan Collection.
    ''' </summary>
    Public ReadOnly Property Plans() As PlanCollection
        Get
            ' PlanEngine is called as a shared method rather than through GetInstance. Delete uses
            ' this collection both for its count and to build the list of blocking plan names.
            If _plans Is Nothing Then
                _plans = New PlanCollection
                PlanEngine.GetPlansByAccountRoleId(_accountRoleId, _plans)
            Else
                _plans.Clean()
            End If

            Return _plans
        End Get
    End Property

    ''' <summary>
    ''' Gets the Extra Feature Collection property.
    ''' </summary>
    Public ReadOnly Property ExtraFeatures() As ExtraFeatureCollection
        Get
            ' Follows the same load-once pattern. Delete reads it as the last of its three
            ' blocking checks.
            If _extraFeatures Is Nothing Then
                _extraFeatures = New ExtraFeatureCollection
                ExtraFeatureEngine.GetExtraFeaturesByAccountRoleId(_accountRoleId, _extraFeatures)
            Else
                _extraFeatures.Clean()
            End If
            Return _extraFeatures
        End Get
    End Property

    ''' <summary>
    ''' Returns the unique key value of the object as a string. For this object the returned string will be the AccountRoleId value.
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            ' The collection class looks roles up by this string. For example, a role with id 42
            ' has key "42", and Contains(42, ...) matches it through the same ToString.
            Return _accountRoleId.ToString
        End Get
    End Property

    ''' <summary>
    ''' Assigns Permission to the Account Role. By assigning permissions to an Account Role, you are giving all users of accounts a specific privilege. To retrieve a permission instance,
    ''' use the Permissions.Entry or Permissions.GetByName methods.
    ''' </summary>
    Public Function AssignPermission(ByRef PermissionRef As Permission) As Result

        ' Holds the result returned to the caller. resultChild keeps the engine's own result so it
        ' can be attached on failure.
        Dim outcome As New Result
        Dim resultChild As Result = Nothing

        ' PermissionRef.Name is read here, outside the Try, so a Nothing argument raises an
        ' exception to the caller instead of producing a failure Result.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignPermission", String.Format("Attempting to assign the permission {0} to the Account Role {1}.", PermissionRef.Name, _name))

        ' The demonstration-login check runs before any permission check, so a demo session always
        ' gets a failure, whatever its permissions.
        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignPermission", "The current Login is for Demonstration only. A permission cannot be assigned to an Account Role.")
            outcome.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        ElseIf PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
            'The current session has appropriate permissions to update a account role. 
            Try
                'Preemtively try to locate the permission in the collection.
                If Me.Permissions.Contains(PermissionRef.Name) Then
                    ' Nothing is written to the store in this branch. The response uses the same
                    ' success status and number as a real assignment, so callers cannot tell the
                    ' two cases apart from the status alone.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignPermission", String.Format("The permission {0} has already been assigned to the Account Role Id {1}.", PermissionRef.Name, Me.Key))
                    outcome.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountRoleSuccess", String.Format("permissionname={0}|accountrolename={1}", PermissionRef.Name, _name))
                Else
                    'Assign the permission to the account role.
                    resultChild = AccountRolePermissionEngine.GetInstance.Save(PermissionRef.PermissionId, _accountRoleId)

                    ' The in-memory collection is changed only after the store accepts the link,
                    ' so a failed save leaves Permissions as it was.
                    If resultChild.Status = Response.ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignPermission", String.Format("Successfully assigned permission {0}.", PermissionRef.Name))
                        outcome.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountRoleSuccess", String.Format("permissionname={0}|accountrolename={1}", PermissionRef.Name, _name))
                        ' Reading Me.Permissions again calls Clean on the cached collection before
                        ' the Add; on the first-ever read it would load from the store instead.
                        Me.Permissions.Add(PermissionRef)
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignPermission", String.Format("Failed to assign permission {0}.", PermissionRef.Name))
                        outcome.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountRoleError", String.Format("permissionname={0}|accountrolename={1}", PermissionRef.Name, _name))
                        ' Attaching the engine's result keeps its detail available to the caller
                        ' under this method's failure response.
                        outcome.AppendChild(resultChild)
                    End If
                End If

            Catch ex As Exception
                ' Any exception is turned into a generic failure Result; the message goes to the
                ' log and the stack trace goes to AdvancedErrors.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "AssignPermission", String.Format("The exception {0} occurred while attempting to assign a Permission to an Account Role.", ex.Message))
                outcome.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ' The stack trace is stored for callers that need more detail than the generic
                ' response gives.
                outcome.AdvancedErrors = String.Format("The following exception occurred while attempting to assign a Permission to an Account Role: {0}.", ex.StackTrace)
            End Try
        Else
            'Failed security check
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignPermission", String.Format("The Account Id: {0} has insufficient permissions to assign a permission to an Account.", SystemSetting.CurrentLogin.AccountId))
            ' The session's account id is logged before the security failure is returned, which
            ' records who was refused.
            outcome.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        ' Every path ends here with a filled Result; no branch leaves outcome without a response.
        Return outcome

    End Function

    ''' <summary>
    ''' Revokes Permission from the Account Role. By removing a permission from an Account Role, you are removing the specific privilege from all users of all accounts under the Account Role. 
    ''' To retrieve a permission instance, use the Permissions.Entry or Permissions.GetByName methods.
    ''' </summary>
    Public Function RevokePermission(ByRef PermissionRef As Permission) As Result
        ' Revoke does not first check whether the permission is assigned. The delete request
        ' always goes to the store, and the engine's result decides success.
        Dim outcome As New Result
        Dim resultChild As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RevokePermission", String.Format("Attempting to revoke the permission {0} from the Account Role {1}.", PermissionRef.Name, _name))

        ' As in AssignPermission, a demonstration login is refused before the UpdateAccount check
        ' is consulted.
        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RevokePermission", "The current Login is for Demonstration only. A permission cannot be revoked from an Account Role.")
            outcome.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        ElseIf PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
            ' Exceptions from the engine or from the collection update below are both caught and
            ' reported as a generic failure.
            Try
                'We can remove it from the Account Role.
                resultChild = AccountRolePermissionEngine.GetInstance.Delete(PermissionRef.PermissionId, _accountRoleId)

                ' The permission is removed from the cached collection only when the store delete
                ' succeeds, which keeps memory and store in step.
                If resultChild.Status = Response.ResponseStatus.Success Then
                    Me.Permissions.Remove(PermissionRef)
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RevokePermission", String.Format("Successfully revoked permission {0}.", PermissionRef.Name))
                    outcome.SetResponse(ResponseStatus.Success, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountRoleSuccess", String.Format("permissionname={0}|accountrolename={1}", PermissionRef.Name, _name))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RevokePermission", String.Format("Failed to revoke permission {0}.", PermissionRef.Name))
                    outcome.SetResponse(ResponseStatus.Failure, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountRoleError", String.Format("permissionname={0}|accountrolename={1}", PermissionRef.Name, _name))
                    outcome.AppendChild(resultChild)
                End If

            Catch ex As Exception
                ' Follows the same exception handling as AssignPermission: the message is logged
                ' and the stack trace is placed in AdvancedErrors.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "RevokePermission", String.Format("The exception {0} occurred while attempting to revoke a Permission from the Account Role.", ex.Message))
                outcome.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                outcome.AdvancedErrors = String.Format("The following exception occurred while attempting to revoke a Permission from the Account Role: {0}.", ex.StackTrace)
            End Try
        Else
            'Failed security check
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RevokePermission", String.Format("The Account Id: {0} has insufficient permissions to revoke a Permission from the Account Role.", SystemSetting.CurrentLogin.AccountId))
            ' Uses the same security response as AssignPermission, logged with the current login's
            ' account id.
            outcome.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        ' The caller always receives a Result; only a Nothing PermissionRef, read before the Try,
        ' can throw from this method.
        Return outcome

    End Function

    ''' <summary>
    ''' Saves the Account Role to the database persistence layer.
    ''' </summary>
    Public Overrides Function Save() As Result

        ' No new Result is made here; outcome takes the base class's Result and responses are
        ' written onto it.
        Dim outcome As Result = Nothing
        Dim responseChild As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Account Role Id {0}.", _accountRoleId))

        ' The base Save runs first, and when its status is not Success that Result is returned
        ' untouched, with no permission check or store write.
        outcome = MyBase.Save

        If outcome.Status = Response.ResponseStatus.Success Then

            ' Checks UpdateAccountRole, a different permission from the UpdateAccount one the
            ' setters and permission methods require.
            If PermissionEngine.GetInstance.CheckPermission("UpdateAccountRole") Then
                'We have permission to save. Now check if the object needs saving.

                If (IsDirty OrElse IsNew) Then
                    ' The engine call and the id update below run inside this Try, so a failure
                    ' between them is still reported as a Result.
                    Try
                        ' The timestamp is set before the engine call so the stored row carries
                        ' it. It stays changed on the object even if the save fails.
                        LastModifiedDateUTC = DateTime.UtcNow
                        ' The engine receives the whole object and reads its current fields,
                        ' including the updated timestamp.
                        responseChild = AccountRoleEngine.GetInstance.Save(Me)

                        If responseChild.Status = Response.ResponseStatus.Success Then

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Account Role Id {0}.", _accountRoleId))
                            outcome.SetResponse(ResponseStatus.Success, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountRoleSuccess", String.Format("accountrolename={0}", _name))

                            ' The engine's integer result becomes the role id. For a new role, -1
                            ' is replaced by the stored id, so Key changes after a successful
                            ' Save.
                            _accountRoleId = responseChild.GetInteger

                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Account Role Id {0}.", _accountRoleId))
                            outcome.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountRoleError", String.Format("accountrolename={0}", _name))
                            ' The engine's result is kept as a child so the caller can see why the
                            ' store rejected the save.
                            outcome.AppendChild(responseChild)
                        End If

                    Catch ex As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Account Role.", ex.Message))
                        outcome.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        outcome.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Account Role: {0}.", ex.StackTrace)
                    End Try
                Else
                    'No database action needed.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Account Role Id {0}. A save is not required.", _accountRoleId))
                    ' An unchanged, already stored role still reports success with the same number
                    ' as a real save, so callers need not check IsDirty first.
                    outcome.SetResponse(ResponseStatus.Success, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountRoleSuccess", String.Format("accountrolename={0}", _name))
                End If
            Else
                'Failed security check
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save an Account Role.", SystemSetting.CurrentLogin.AccountId))
                ' A denied save overwrites the base's success response with a security failure.
                outcome.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If

        End If

        ' Returns the base's Result, with this method's response written onto it on every path
        ' that got past the base step.
        Return outcome

    End Function

    ''' <summary>
    ''' Deletes the Account Role from the database persistence layer.
    ''' </summary>
    Public Overrides Function Delete() As Result
        ' As in Save, outcome takes the base class's Result and is filled in further below.
        Dim outcome As Result = Nothing
        Dim responseChild As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting Account Role deletion.")

        ' The base Delete must succeed first; otherwise its Result is returned and nothing below
        ' runs.
        outcome = MyBase.Delete

        If outcome.Status = Response.ResponseStatus.Success Then

            ' Requires DeleteAccountRole. The blocking checks inside run only when this passes.
            If PermissionEngine.GetInstance.CheckPermission("DeleteAccountRole") Then
                'The current security credential can delete the account role.

                Try

                    ' The three checks run in a fixed order: accounts, then plans, then extra
                    ' features. The first non-empty collection blocks the delete, and each
                    ' property read may load that collection from the store.
                    If Me.Accounts.Count <> 0 Then
                        'There are associated Accounts with this role. Therefore the role cannot be deleted.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Unable to delete Account Role Id {0} as {1} Account(s) are currently members of this role.", Me.AccountRoleId, Me.Accounts.Count))
                        outcome.SetResponse(ResponseStatus.Failure, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountRoleError", String.Format("accountrolename={0}|accountcount={1}", Me.Name, Me.Accounts.Count))

                    ElseIf Me.Plans.Count <> 0 Then
                        'The Account Role is currently assigned to Plan Object(s).
                        Dim workBuffer As New Text.StringBuilder
                        ' Reading Me.Plans again here only calls Clean, since the count check
                        ' above already loaded it.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Unable to delete Account Role Id {0} as {1} Plan(s) are currently assigned to this role.", Me.AccountRoleId, Me.Plans.Count))
                        ' Builds a comma-separated list of plan names for the message. For
                        ' example, plans "Basic" and "Pro" give "Basic, Pro, ", with the trailing
                        ' separator kept.
                        For Each planRef As Plan In Me.Plans
                            ' AppendFormat adds a comma and space after every name, including the
                            ' last one.
                            workBuffer.AppendFormat("{0}, ", planRef.Name)
                        Next
                        ' The plan list is passed as the planlist value of a key=value string
                        ' whose pairs are separated by a pipe character.
                        outcome.SetResponse(ResponseStatus.Failure, 8, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountRoleError", String.Format("accountrolename={0}|planlist={1}", Me.Name, workBuffer.ToString))

                    ElseIf Me.ExtraFeatures.Count <> 0 Then
                        'The Account Role is currently assigned to Extra Feature object(s).
                        Dim efc As ExtraFeatureCollection = Me.ExtraFeatures
                        ' Builds a separate buffer for the extra feature names, in the same "name,
                        ' " format as the plan list.
                        Dim workBuffer As New Text.StringBuilder
                        ' The count is read from the cached collection already loaded by the check
                        ' above.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Unable to delete Account Role Id {0} as {1} Extra Feature(s) are currently assigned to this role.", Me.AccountRoleId, Me.ExtraFeatures.Count))
                        ' Iterates the local efc reference, which is the same cached collection
                        ' that Me.ExtraFeatures returns.
                        For Each efRef As ExtraFeature In efc
                            workBuffer.AppendFormat("{0}, ", efRef.Name)
                        Next
                        ' Same message layout as the plan case, but with the extrafeaturelist key
                        ' and a different response number.
                        outcome.SetResponse(ResponseStatus.Failure, 9, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountRoleError", String.Format("accountrolename={0}|extrafeaturelist={1}", Me.Name, workBuffer.ToString))

                    Else
                        'Remove all permissions.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Preparing to delete all permissions assigned to the Account Role Id {0}.", Me.AccountRoleId))
                        ' Permission links are removed before the role itself. If the role delete
                        ' then fails, those links are already gone and are not restored here.
                        responseChild = AccountRolePermissionEngine.GetInstance.DeleteAll(Me.AccountRoleId)

                        ' The role delete runs only when every permission link was removed.
                        If responseChild.Status = Response.ResponseStatus.Success Then
                            'Preparing to delete the Account Role.
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Preparing to delete the Account Role Id: {0}.", Me.AccountRoleId))
                            ' The engine receives the whole object. responseChild now holds this
                            ' step's result, replacing the DeleteAll result.
                            responseChild = AccountRoleEngine.GetInstance.Delete(Me)
                            If responseChild.Status = Response.ResponseStatus.Success Then
                                ' IsDeleted is set only when both store steps succeed, and the
                                ' branch below decides success from this flag alone.
                                IsDeleted = True
                            End If
                        End If

                        ' Decides the response from the IsDeleted flag, so one branch covers a
                        ' failure at either store step.
                        If IsDeleted Then
                            ' Success logs and reports the role's id and name, which are still
                            ' readable after the delete.
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Account Role Id {0}.", Me.AccountRoleId))
                            outcome.SetResponse(ResponseStatus.Success, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountRoleSuccess", String.Format("accountrolename={0}", Me.Name))
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Account Role Id {0}.", Me.AccountRoleId))
                            ' The failure response carries only the role name; the specific cause
                            ' is in the attached child.
                            outcome.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountRoleError", String.Format("accountrolename={0}", Me.Name))
                            ' The child attached is whichever step failed last: the DeleteAll
                            ' result, or the role Delete result if DeleteAll succeeded.
                            outcome.AppendChild(responseChild)
                        End If

                    End If

                Catch ex As Exception
                    ' Exceptions, including any raised while loading the blocking collections,
                    ' become a generic failure Result.
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete an Account Role.", ex.Message))
                    outcome.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    ' As in the other methods, the stack trace goes to AdvancedErrors rather than
                    ' into the response text.
                    outcome.AdvancedErrors = String.Format("The following exception occurred while attempting to delete an Account Role: {0}.", ex.StackTrace)
                End Try
            Else
                'Failed security check
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete an Account Role.", SystemSetting.CurrentLogin.AccountId))
                ' Overwrites the base's success response with a security failure, so the role is
                ' left in place.
                outcome.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If

        End If

        ' The caller receives the base's Result with this method's response applied, or the base's
        ' own failure unchanged.
        Return outcome

    End Function

End Class
