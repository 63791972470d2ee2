' Represents one billing tax rule: its id, owning account id, name, tax-code requirement, tax band
' id, rule type and country code. The tax band, parent account, counties and countries are fetched
' through their engines on first read and then held in private fields. Each editable setter
' changes its field only when the new value differs and the current login passes the
' "UpdateAccount" permission check, and only then sets IsDirty. Save and Delete each run the base
' class version first and go on only if it succeeds. They pass the object to TaxRuleEngine and
' report every outcome, exceptions included, as a Result rather than throwing.
Option Explicit On
Option Strict On

Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Billing.Enumerators
Imports SOLTAVIK.Base

Namespace Billing

#Region " TaxRule "
    Public NotInheritable Class TaxRule
        Inherits HelmDataObject

#Region "Private Variables"

        Private Const ClassName As String = "TaxRule"

        Private _taxRuleId As Integer
        Private _accountId As Integer
        Private _name As String
        Private _hasTaxCode As TaxCodeRequiredEnum
        Private _taxBandId As Integer
        ''' <summary>
        ''' Filled the first time ParentAccount is read and reused after that.
        ''' </summary>
        Private _account As Account = Nothing
        ''' <summary>
        ''' Filled the first time Band is read; while it stays Nothing, each read asks TaxBandEngine
        ''' again.
        ''' </summary>
        Private _taxBand As TaxBand = Nothing
        Private _type As TaxRuleTypeEnum
        Private _countryCode As String
        ''' <summary>
        ''' Created and filled on the first read of Counties; later reads reuse this instance.
        ''' </summary>
        Private _counties As TaxRuleCountyCollection = Nothing
        Private _countries As TaxRuleCountryCollection = Nothing
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Friend, so only code in this assembly can create rules; the engine and collection code
        ''' build them from stored data or for new records.
        ''' </summary>
        Friend Sub New(ByVal TaxRuleId As Integer, ByVal AccountId As Integer, ByVal TaxRuleName As String, _
                       ByVal HasTaxCode As TaxCodeRequiredEnum, ByVal TaxBandId As Integer, ByVal TaxRuleType As TaxRuleTypeEnum, ByVal CountryCode As String, ByVal CreationDate As Date, ByVal LastModifiedDate As Date)
            MyBase.New(CreationDate, LastModifiedDate)
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
            Me._taxRuleId = TaxRuleId
            Me._accountId = AccountId
            Me._name = TaxRuleName
            Me._hasTaxCode = HasTaxCode
            Me._taxBandId = TaxBandId
            Me._type = TaxRuleType
            Me._countryCode = CountryCode
            ' An id of -1 marks a rule not yet stored, so New(-1, ...) gives an object that Save
            ' will hand to the engine even when IsDirty is false.
            Me.IsNew = (_taxRuleId = -1)
        End Sub
#End Region

#Region "Public Properties"
        Public ReadOnly Property TaxRuleId() As Integer
            Get
                Return _taxRuleId
            End Get
        End Property

        Public ReadOnly Property AccountId() As Integer
            Get
                Return _accountId
            End Get
        End Property

        Public Property Name() As String
            Get
                Return Me._name
            End Get
            Set(ByVal Value As String)
                Dim modified As Boolean = False
                ' The compare is case-sensitive under the invariant culture, so "vat" to "VAT"
                ' counts as a change. Because of AndAlso, the permission is checked only for a
                ' real change. A denied change is dropped without any error and leaves IsDirty as
                ' it was.
                If String.Compare(Value, Me._name, False, Globalization.CultureInfo.InvariantCulture) <> 0 AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
                    Me._name = Value
                    modified = True
                End If

                If modified Then
                    Me.IsDirty = True
                End If
            End Set
        End Property

        Public Property HasTaxCode() As TaxCodeRequiredEnum
            Get
                Return Me._hasTaxCode
            End Get
            Set(ByVal Value As TaxCodeRequiredEnum)
                Dim modified As Boolean = False
                ' An equal value, or a login without "UpdateAccount", leaves both the field and
                ' IsDirty untouched.
                If Value <> Me._hasTaxCode AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
                    Me._hasTaxCode = Value
                    modified = True
                End If
                If modified Then
                    Me.IsDirty = True
                End If
            End Set
        End Property

        Public Property TaxBandId() As Integer
            Get
                Return _taxBandId
            End Get
            Set(ByVal Value As Integer)
                Dim modified As Boolean = False
                ' Same rule as the other setters: the id changes and the object becomes dirty only
                ' for a differing value and a permitted login.
                If Value <> Me._taxBandId AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
                    Me._taxBandId = Value
                    modified = True
                End If
                If modified Then
                    Me.IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Loads the band by the current _taxBandId through TaxBandEngine, which fills _taxBand by
        ''' reference.
        ''' </summary>
        Public ReadOnly Property Band() As TaxBand
            Get
                If _taxBand Is Nothing Then
                    TaxBandEngine.GetInstance().GetTaxBand(_taxBandId, _taxBand)
                End If
                Return _taxBand
            End Get

        End Property

        ''' <summary>
        ''' Loads the owning account by _accountId through AccountEngine on first use and caches it
        ''' in _account.
        ''' </summary>
        Private ReadOnly Property ParentAccount() As Account
            Get
                If _account Is Nothing Then
                    AccountEngine.GetInstance().GetAccount(Me._accountId, _account)
                End If
                Return _account
            End Get
        End Property

        Public Property TaxRuleType() As TaxRuleTypeEnum
            Get
                Return _type
            End Get
            Set(ByVal Value As TaxRuleTypeEnum)
                Dim modified As Boolean = False
                ' A differing type is accepted only when the login holds "UpdateAccount";
                ' otherwise the call does nothing.
                If _type <> Value AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
                    Me._type = Value
                    modified = True
                End If
                If modified Then
                    Me.IsDirty = True
                End If
            End Set
        End Property

        Public Property CountryCode() As String
            Get
                Return Me._countryCode
            End Get
            Set(ByVal Value As String)
                Dim modified As Boolean = False
                ' VB string <> treats Nothing and "" as equal, so switching between them neither
                ' changes the field nor marks the rule dirty.
                If Me._countryCode <> Value AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
                    Me._countryCode = Value
                    modified = True
                End If
                If modified Then
                    Me.IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' On first read, the collection is loaded with the TaxRuleId of that moment. A rule still
        ''' at -1 loads against -1, and the collection is not reloaded after Save assigns a real id.
        ''' Later reads call Clean on the cached collection instead of reloading it.
        ''' </summary>
        Public ReadOnly Property Counties() As TaxRuleCountyCollection
            Get
                If _counties Is Nothing Then
                    _counties = New TaxRuleCountyCollection
                    TaxRuleCountyEngine.GetInstance.GetTaxRuleCountys(TaxRuleId, _counties)
                Else
                    _counties.Clean()
                End If
                Return _counties
            End Get
        End Property

        ''' <summary>
        ''' Works like Counties, but with TaxRuleCountryEngine and a TaxRuleCountryCollection.
        ''' </summary>
        Public ReadOnly Property Countries() As TaxRuleCountryCollection
            Get
                If _countries Is Nothing Then
                    _countries = New TaxRuleCountryCollection
                    TaxRuleCountryEngine.GetInstance.GetTaxRuleCountrys(TaxRuleId, _countries)
                Else
                    _countries.Clean()
                End If
                Return _countries
            End Get
        End Property

        ''' <summary>
        ''' The id as a string, e.g. 42 gives "42", which is the form TaxRuleCollection.Contains
        ''' passes to its base lookup.
        ''' </summary>
        Public Overrides ReadOnly Property Key() As String
            Get
                Return Me._taxRuleId.ToString()
            End Get
        End Property

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' There are three gates in order: the base Save must succeed, the login must hold
        ''' "UpdateAccount", and the rule must be dirty or new. Only then is TaxRuleEngine called. A
        ''' failed base Save returns its result unchanged.
        ''' </summary>
        Public Overrides Function Save() As Result

            Dim result As Result = Nothing
            Dim tempResult As Result = Nothing
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save the Tax Rule.")

            ' call superclass
            result = MyBase.Save()
            If result.Status = Response.ResponseStatus.Success Then
                If PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
                    ' A clean, already-stored rule skips the engine and still reports success.
                    If Me.IsDirty OrElse Me.IsNew Then
                        Try
                            ' The timestamp is set before the engine call so the stored record
                            ' carries the UTC save time.
                            Me.LastModifiedDateUTC = DateTime.UtcNow
                            tempResult = TaxRuleEngine.GetInstance().Save(Me)
                            ' On success, the integer in the engine's result replaces _taxRuleId
                            ' for every save, not just inserts. A rule saved with -1 therefore
                            ' takes its stored id, and its Key changes with it.
                            If tempResult.Status = Response.ResponseStatus.Success Then
                                ' When an object is saved, the control is passed back so
                                ' That we can update the unique id in this level for future
                                ' Updates. We only do this when the object was initially
                                ' New.
                                Me._taxRuleId = tempResult.GetInteger
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Tax Rule Id {0}.", _taxRuleId))
                                result.SetResponse(Response.ResponseStatus.Success, 4, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTaxSuccess", String.Format("taxrulename={0}", _name))
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Tax Rule Id {0}.", _taxRuleId))
                                result.SetResponse(Response.ResponseStatus.Error, 4, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTaxError", String.Format("taxrulename={0}", _name))
                                ' The engine's own Result is nested under this one so the caller
                                ' can see the underlying cause.
                                result.AppendChild(tempResult)
                            End If
                        Catch ex As Exception
                            ' Exceptions do not propagate; they become an error Result with the
                            ' stack trace placed in AdvancedErrors.
                            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Tax Rule.", ex.Message))
                            result.SetResponse(Response.ResponseStatus.Error, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTaxError")
                            result.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Tax Rule: {0}.", ex.StackTrace)
                        End Try
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Tax Rule Id {0}. A save is not required.", _taxRuleId))
                        result.SetResponse(Response.ResponseStatus.Success, 4, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTaxSuccess")
                    End If
                Else
                    ' The logged id is the current login's account, not the rule's _accountId.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Tax Rule.", SystemSetting.CurrentLogin.AccountId))
                    result.SetResponse(Response.ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If
            End If
            Return result

        End Function

        ''' <summary>
        ''' Uses the "DeleteAccount" permission rather than "UpdateAccount", and does no dirty or
        ''' new check; once the base Delete succeeds, the engine is always asked to delete.
        ''' </summary>
        Public Overrides Function [Delete]() As Result
            Dim result As Result = Nothing
            Dim tempResult As Result = Nothing
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Tax Rule Id {0}.", _taxRuleId))

            ' Call Superclass
            result = MyBase.Delete()
            If result.Status = Response.ResponseStatus.Success Then
                If PermissionEngine.GetInstance().CheckPermission("DeleteAccount") Then
                    Try
                        tempResult = TaxRuleEngine.GetInstance().Delete(Me)
                        If tempResult.Status = Response.ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Tax Rule Id {0}.", _taxRuleId))
                            result.SetResponse(Response.ResponseStatus.Success, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTaxSuccess", String.Format("taxrulename={0}", _name))
                            ' IsDeleted is set only after the engine reports success, so a failed
                            ' delete leaves the flag as it was.
                            Me.IsDeleted = True
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Tax Rule Id {0}.", _taxRuleId))
                            result.SetResponse(Response.ResponseStatus.Error, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTaxError", String.Format("taxrulename={0}", _name))
                            result.AppendChild(tempResult)
                        End If
                    Catch ex As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the Tax Rule.", ex.Message))
                        ' An exception here is reported under the "Generic" message key, while
                        ' Save uses "BillingTaxError".
                        result.SetResponse(Response.ResponseStatus.Error, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                        result.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Tax Rule: {0}.", ex.StackTrace)
                    End Try
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Tax Rule.", SystemSetting.CurrentLogin.AccountId))
                    result.SetResponse(Response.ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If
            End If

            Return result
        End Function

#End Region

    End Class
#End Region
End Namespace
