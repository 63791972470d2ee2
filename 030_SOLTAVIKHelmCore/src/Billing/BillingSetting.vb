' Models one named billing setting value for an account and routes its persistence through
' BillingSettingEngine. The constructor is Friend, so instances come only from code in the same
' assembly; the engine builds them either fresh and marked new, or from a database row. Changing
' Value marks the object dirty, and Save uses the IsNew and IsDirty flags from HelmDataObject to
' decide whether to call the engine at all. The engine clears those flags after a successful
' write. Save and Delete both run the base-class step first, then the UpdateAccount permission
' check, and then wrap the engine's result in their own.
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

Namespace Billing

    ''' <summary>
    ''' Sealed. The pair AccountId and Name identifies a setting, both in Key and in the values the
    ''' engine sends to its Add, Update, Get and Delete procedures.
    ''' </summary>
    Public NotInheritable Class BillingSetting
        Inherits HelmDataObject

#Region " Member Variables "
        ' Class Name
        Private Const ClassName As String = "BillingSetting"

        Private _accountId As Integer
        Private _name As String
        ''' <summary>
        ''' The only field that can change after construction, through the Value setter.
        ''' </summary>
        Private _value As String

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Both dates go straight to the base class. The engine passes the same UtcNow for each
        ''' when creating, or the stored tick values when loading a row.
        ''' </summary>
        Friend Sub New(ByVal AccountId As Integer, _
                       ByVal Name As String, _
                       ByVal Value As String, _
                       ByVal CreationDate As DateTime, _
                       ByVal LastModifiedDate As DateTime)

            MyBase.New(CreationDate, LastModifiedDate)

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", _
                "Creating a new object instance.")

            Me._accountId = AccountId
            Me._name = Name
            Me._value = Value

        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' There is no setter here or on Name, so an instance's identity is fixed for its lifetime.
        ''' </summary>
        Public ReadOnly Property AccountId() As Integer
            Get
                Return Me._accountId
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return Me._name
            End Get
        End Property

        ''' <summary>
        ''' The setter ignores an assignment, raising no error, when the new string equals the
        ''' current one or the current login lacks UpdateAccount. The comparison is case-sensitive
        ''' under the invariant culture, so changing "GBP" to "gbp" counts as a change, but
        ''' assigning "GBP" again leaves IsDirty untouched.
        ''' </summary>
        Public Property Value() As String
            Get
                Return Me._value
            End Get
            Set(ByVal Value As String)
                If String.Compare(Value, Me._value, False, System.Globalization.CultureInfo.InvariantCulture) <> 0 _
                    AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
                    Me._value = Value
                    ' Marking dirty is what makes Save take the engine path for an existing
                    ' setting; without it Save reports that no change needs saving.
                    Me.IsDirty = True
                End If
            End Set
        End Property


#End Region

#Region " Methods "

        Public Overrides ReadOnly Property Key() As String
            Get
                ' For example, AccountId 42 and Name "TaxCode" give "42|TaxCode".
                Return String.Concat(Me._accountId, "|", Me._name)
            End Get
        End Property

        ''' <summary>
        ''' The Result comes from MyBase.Save. If its status isn't Success, it is returned unchanged
        ''' and nothing further runs. Otherwise that same Result object is overwritten by
        ''' SetResponse, so the caller receives one instance whose status reflects the last step
        ''' reached.
        ''' </summary>
        Public Overrides Function Save() As SOLTAVIK.Helm.Response.Result

            ' Instantiate a result object
            Dim result As SOLTAVIK.Helm.Response.Result = Nothing
            Dim billingSettingResult As SOLTAVIK.Helm.Response.Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                String.Format("Attempting to save the Billing Setting {0} for Account Id {1}.", Me._name, Me._accountId))

            ' Call the MyBase method
            result = MyBase.Save()

            ' Check whether the common validation succeeded
            If result.Status = ResponseStatus.Success Then

                ' Check for necessary permissions
                If PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then

                    ' Proceed with Create/Update only if this is a new instance,
                    ' or the object has changed since it was retrieved
                    Dim create As Boolean = Me.IsDirty OrElse Me.IsNew
                    ' For a new instance the engine runs Billing_SettingAdd, and for a dirty one
                    ' Billing_SettingUpdate. On success the engine resets both flags, so a second
                    ' Save straight afterwards reports no change.
                    If create Then
                        ' Fire the database-access logic
                        Try

                            ' ** DATA ACCESS **
                            ' Set the LastModifiedDate before persisting the record,
                            ' but do not set the IsDirty flag, as this would result in
                            ' a duplicate call to the data-layer from within the save()
                            Me.LastModifiedDateUTC = DateTime.UtcNow
                            ' A SqlException is handled inside the engine and comes back as a
                            ' Failure result; any other exception from the engine lands in the
                            ' Catch below.
                            billingSettingResult = BillingSettingEngine.Save(Me)
                            ' ** END - DATA ACCESS **

                            If billingSettingResult.Status = ResponseStatus.Success Then
                                ' Log a debug message
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                    String.Format("Successfully saved Billing Setting {0} for Account Id {1}.", Me._name, Me._accountId))

                                ' Create success result
                                result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingSuccess", String.Format("settingname={0}", Me._name))
                            Else
                                ' Log the failure
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                    String.Format("Failed to save Billing Setting {0} for Account Id {1}.", Me._name, Me._accountId))

                                ' Create failure result
                                result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingError", String.Format("settingname={0}", Me._name))
                                ' Nesting the engine's result keeps its stored procedure name and
                                ' error details available beneath this object's own failure
                                ' response.
                                result.AppendChild(billingSettingResult)
                            End If

                        Catch ex As Exception

                            ' Log the error
                            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                String.Format("The exception {0} occurred while attempting to save the Billing Setting.", ex.Message))

                            ' Create failure result
                            result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                            ' Only the stack trace goes into AdvancedErrors; the exception message
                            ' appears solely in the log line above.
                            result.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Billing Setting: {0}.", ex.StackTrace)

                        End Try

                    Else
                        ' The object has NOT changed since it was instantiated or retrieved,
                        ' and is NOT new: save operation is not required
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                            String.Format("No data has changed for Billing Setting {0} for Account Id {1}. A save is not required.", Me._name, Me._accountId))

                        ' Set the result information
                        result.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                    End If
                Else
                    ' Log the error
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                        String.Format("The Account Id: {0} has insufficient permissions to save a Billing Setting.", SystemSetting.CurrentLogin.AccountId))

                    ' Create security error result
                    result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If

            End If

            ' Return the function result
            Return result

        End Function

        ''' <summary>
        ''' Unlike Save, there is no new or dirty check here: once the base step and the permission
        ''' check pass, the engine delete runs every time. IsDeleted becomes True only after the
        ''' engine reports success, and a failure leaves the object marked as before.
        ''' </summary>
        Public Overrides Function Delete() As SOLTAVIK.Helm.Response.Result

            Dim result As SOLTAVIK.Helm.Response.Result = Nothing
            Dim billingSettingResult As SOLTAVIK.Helm.Response.Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                String.Format("Attempting to delete the Billing Setting {0} for Account Id {1}.", Me._name, Me._accountId))

            ' Call the MyBase method
            result = MyBase.Delete()

            ' Check whether the common validation succeeded
            If result.Status = ResponseStatus.Success Then

                ' Check for necessary permissions
                If PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then

                    Try

                        ' ** DATA ACCESS **
                        billingSettingResult = BillingSettingEngine.Delete(Me)
                        ' ** END - DATA ACCESS **

                        If billingSettingResult.Status = ResponseStatus.Success Then
                            ' Log a debug message
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                String.Format("Successfully deleted Billing Setting {0} for Account Id {1}.", Me._name, Me._accountId))

                            ' Create success result
                            result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingSuccess", String.Format("settingname={0}", Me._name))

                            ' Set Deleted status to true
                            Me.IsDeleted = True
                        Else
                            ' Log the failure
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                String.Format("Failed to delete Billing Setting {0} for Account Id {1}.", Me._name, Me._accountId))

                            ' Create failure result
                            result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingError", String.Format("settingname={0}", Me._name))
                            result.AppendChild(billingSettingResult)
                        End If

                    Catch ex As Exception

                        ' Log the error
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                            String.Format("The exception {0} occurred while attempting to delete the Billing Setting.", ex.Message))

                        ' Create failure result
                        result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                        result.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Billing Setting: {0}.", ex.StackTrace)

                    End Try

                Else
                    ' Log the error
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                        String.Format("The Account Id: {0} has insufficient permissions to delete a Billing Setting.", SystemSetting.CurrentLogin.AccountId))

                    ' Create security error result
                    result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If

            End If

            ' Return the function result
            Return result

        End Function


#End Region

    End Class

End Namespace
