Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

Namespace Billing
    ''' <summary>
    ''' Exposes methods and properties used to recover and manipulate the billing settings for an <see cref="Account" />. These includes accessing and creating <see cref="TaxBand">Tax Bands</see>, <see cref="TaxRule">Tax Rule,s</see> as well as the applicable <see cref="TaxBand">Tax Band</see> and Tax Code.
    ''' </summary>
    ''' <remarks>A pre-requisite to managing an <see cref="AccountSetting" /> is the instantiation and initialisation of a <see cref="Context">Context Object</see>.</remarks>
    Public NotInheritable Class TaxSetting

#Region "Declarations"
        Private Const ClassName As String = "TaxSetting"

        Private _accountId As Integer
        Private _account As Account = Nothing
        Private _taxCode As BillingSetting = Nothing
        Private _defaultTaxBand As TaxBand = Nothing
        Private _taxBand As TaxBand = Nothing
        Private _taxBands As TaxBandCollection = Nothing
        Private _taxRules As TaxRuleCollection = Nothing
        Private _taxCodeExists As Boolean
#End Region

#Region "Constructor"
        Public Sub New(ByVal AccountId As Integer)
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
            _accountId = AccountId
        End Sub
#End Region

#Region "Properties"
        ''' <summary>
        ''' Returns the billing TaxCode for <see cref="Account.SelfAccountId" />.
        ''' </summary>
        Public ReadOnly Property TaxCode() As String
            Get
                Dim ReturnValue As String = String.Empty

                If _taxCode Is Nothing Then
                    _taxCode = ParentAccount.Billing.GetSetting("TaxCode", SOLTAVIK.Base.Enumerators.DataTypeEnum.String)

                    If _taxCode IsNot Nothing Then
                        ReturnValue = _taxCode.Value
                        _taxCodeExists = True
                    Else
                        _taxCodeExists = False
                    End If
                Else
                    ReturnValue = _taxCode.Value
                End If

                Return ReturnValue
            End Get
        End Property

        Public ReadOnly Property DefaultTaxBand() As TaxBand
            Get
                ' Return the default Tax Band
                If _defaultTaxBand Is Nothing Then
                    Dim ReturnValue As BillingSetting = Nothing
                    ReturnValue = ParentAccount.Billing.GetSetting("DefaultTaxBand", SOLTAVIK.Base.Enumerators.DataTypeEnum.Integer)

                    If ReturnValue Is Nothing Then
                        ' this is the Parent Default Band but nothing had been set
                        _defaultTaxBand = New TaxBand(0, _accountId, SOLTAVIK.Base.TranslationEngine.GetInstance.Translation.Translate("ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic", 1), 0, DateTime.UtcNow, DateTime.UtcNow)
                    Else
                        TaxBandEngine.GetInstance.GetTaxBand(Integer.Parse(ReturnValue.Value), _defaultTaxBand)
                    End If
                End If

                Return _defaultTaxBand
            End Get
        End Property

        ''' <summary>
        ''' Returns the applicable <see cref="TaxBand">Tax Band</see> for <paramref name="AccountId" />.
        ''' </summary>
        Public ReadOnly Property TaxBand() As TaxBand
            Get
                If _taxBand Is Nothing Then
                    _taxBand = DetermineTaxBand()
                End If

                Return _taxBand
            End Get
        End Property

        ''' <summary>
        ''' Returns an <see cref="TaxBandCollection">Tax Band Collection</see> which contains the <see cref="Tax Band">Tax Bands</see> created by <see cref="Account.SelfAccountId" />.
        ''' </summary>
        Public ReadOnly Property TaxBands() As TaxBandCollection
            Get
                If _taxBands Is Nothing Then
                    ' Create the Collection and Load the Children
                    _taxBands = New TaxBandCollection()
                    TaxBandEngine.GetInstance.GetTaxBands(_accountId, _taxBands)
                Else
                    ' Clean the Collection (Check for Late Deletes)
                    _taxBands.Clean()
                End If

                Return _taxBands
            End Get
        End Property

        ''' <summary>
        ''' Returns a <see cref="TaxRuleCollection">Tax Rule Collection</see> which contains the <see cref="TaxRule">Tax Rules</see> created by <see cref="Account.SelfAccountId" />.
        ''' </summary>
        Public ReadOnly Property Rules() As TaxRuleCollection
            Get
                If _taxRules Is Nothing Then
                    ' Create the Collection and Load the Children
                    _taxRules = New TaxRuleCollection()
                    TaxRuleEngine.GetInstance.GetTaxRules(_accountId, _taxRules)
                Else
                    ' Clean the Collection (Check for Late Deletes)
                    _taxRules.Clean()
                End If

                Return _taxRules
            End Get
        End Property

        ''' <summary>
        ''' Returns the parent <see cref="Account" /> Object.
        ''' </summary>
        Private ReadOnly Property ParentAccount() As Account
            Get
                If _account Is Nothing Then
                    AccountEngine.GetInstance.GetAccount(_accountId, _account)
                End If

                Return _account
            End Get
        End Property
#End Region

#Region "Methods"
        ''' <summary>
        ''' Sets the Tax Code for <see cref="Account.SelfAccountId" />. This value should be a unique identifying GUID for the organisation.
        ''' </summary>
        ''' <param name="Code">A <see cref="String"/> containing the Code or GUID.</param>
        ''' <returns>A <see cref="Result"/> object.</returns>
        ''' <remarks>A pre-requisite to invoking this method is the instantiation and initialisation of a <see cref="Context">Context Object</see>.</remarks>
        Public Function SetTaxCode(ByVal Code As String) As Result
            Dim ReturnValue As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetTaxCode", String.Format("Attempting Set the Tax Code for Account Id {0}.", _accountId))

            If CoreEngine.GetInstance.IsCurrentLoginDemo = True Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetTaxCode", "The current Login is for Demonstration only. A Tax Band cannot be created.")

                ReturnValue = New Result()
                ReturnValue.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

            ElseIf PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
                ReturnValue = ParentAccount.Billing.SetString("TaxCode", Code)

            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetTaxCode", String.Format("The Account Id: {0} has insufficient permissions to set the Tax Code.", SystemSetting.CurrentLogin.AccountId))

                ReturnValue = New Result()
                ReturnValue.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If

            Return ReturnValue
        End Function

        ''' <summary>
        ''' Creates a <see cref="TaxBand">Tax Band</see> for <paramref name="AccountId" />.
        ''' Once a Tax Band has been successfully created, <see cref="Result" />.Value will store the unique GUID identifier for the <see cref="TaxBand">Tax Band</see> that was created.
        ''' </summary>
        ''' <param name="Name"></param>
        ''' <param name="Percentage"></param>
        ''' <param name="IsDefault"></param>
        ''' <returns>A <see cref="Result" /> object.</returns>
        ''' <remarks>A pre-requisite to invoking this method is the instantiation and initialisation of a <see cref="Context">Context Object</see>.</remarks>
        Public Function CreateTaxBand(ByVal Name As String, ByVal Percentage As Decimal, ByVal IsDefault As Boolean) As Result
            Dim ReturnValue As New Result()
            Dim TaxBandResult As Result = Nothing
            Dim TaxBandObj As TaxBand = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTaxBand", String.Format("Attempting to create Tax Band for Account Id {0}.", _accountId))

            If CoreEngine.GetInstance.IsCurrentLoginDemo = True Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTaxBand", "The current Login is for Demonstration only. A Tax Band cannot be created.")
                ReturnValue.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

            ElseIf PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
                Try
                    If TaxBands.GetByName(Name) Is Nothing Then
                        TaxBandResult = TaxBandEngine.GetInstance.Create(_accountId, Name, Percentage, TaxBandObj)

                        If TaxBandResult.Status = ResponseStatus.Success Then

                            ReturnValue.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTaxSuccess", String.Format("taxbandname={0}", Name))
                            ReturnValue.SetInteger(TaxBandObj.TaxBandId)

                            If _taxBands Is Nothing = False Then
                                _taxBands.Add(TaxBandObj)
                            End If

                            If IsDefault Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTaxBand", String.Format("Attempting to set the Tax Band {0} as default for Account Id {1}.", TaxBandObj.TaxBandId, _accountId))

                                TaxBandResult = SetDefaultTaxBand(TaxBandObj)

                                If TaxBandResult.Status = ResponseStatus.Success Then
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTaxBand", String.Format("Successfully set the Tax Band {0} as default.", TaxBandObj.TaxBandId))
                                Else
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTaxBand", String.Format("Failed to set the Tax Band {0} as default.", TaxBandObj.TaxBandId))
                                    ReturnValue.Status = ResponseStatus.Failure
                                    ReturnValue.AppendChild(TaxBandResult)
                                End If
                            End If
                        Else
                            ReturnValue.SetResponse(ResponseStatus.Failure, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTaxError", String.Format("taxbandname={0}", Name))
                        End If

                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTaxBand", String.Format("Unable to create Tax Band for Account Id {0} as a Tax Band of this name already exists.", _accountId))

                        ReturnValue.SetResponse(ResponseStatus.Failure, 14, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTaxError")
                    End If
                Catch ex As Exception
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTaxBand", String.Format("The exception {0} occurred while attempting to create a Tax Band.", ex.Message))

                    ReturnValue.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    ReturnValue.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Tax Band: {0}.", ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTaxBand", String.Format("The Account Id: {0} has insufficient permissions to create a Tax Band.", SystemSetting.CurrentLogin.AccountId))

                ReturnValue.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If

            Return ReturnValue
        End Function

        ''' <summary>
        ''' Creates a <see cref="TaxRule">Tax Rule</see> for <paramref name="AccountId" />. <paramref name="TaxRule">Tax Rule</paramref> must be explicitly created for <paramref name="Country Code" /> using this method before it can be applied during the <paramref name="TaxRuleType" /> evaluation stage of the <see cref="Bill">Billing Process</see>.
        ''' Once a <see cref="TaxRule">Tax Rule</see> has been successfully created, <paramref name="TaxRuleRef" /> will store a reference to the <see cref="TaxRule">Tax Rule</see> that was created.
        ''' </summary>
        ''' <param name="Name"></param>
        ''' <param name="HasTaxCode"></param>
        ''' <param name="TaxRuleType"></param>
        ''' <param name="CountryCode">The <paramref name="TaxRuleType" /> of <see cref="[Writable].County">Writable.County</see> requires the specification of a <paramref name="Country Code" />.</param>
        ''' <param name="TaxBandId"></param>
        ''' <param name="TaxRuleRef"></param>
        ''' <returns>A <see cref="Result" /> object.</returns>
        ''' <remarks>A pre-requisite to invoking this method is the instantiation and initialisation of a <see cref="Context">Context Object</see>.</remarks>
        Public Function CreateTaxRule(ByVal Name As String, ByVal HasTaxCode As Enumerators.TaxCodeRequiredEnum, ByVal TaxRuleType As Enumerators.TaxRuleTypeEnum, ByVal CountryCode As String, ByVal TaxBandId As Integer, ByRef TaxRuleRef As TaxRule) As Result
            Dim Result As Result = Nothing
            Dim ReturnValue As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTaxRule", String.Format("Attempting to create Tax Rule for Account Id {0}.", _accountId))

            Result = CoreEngine.GetInstance.CheckPermission(Helm.Core.Enumerators.PermissionTypeEnum.Update)

            If Result.Status = ResponseStatus.Success Then

                Try
                    ReturnValue = TaxRuleEngine.GetInstance.Create(_accountId, Name, HasTaxCode, TaxBandId, TaxRuleType, CountryCode, TaxRuleRef)

                    If ReturnValue.Status = ResponseStatus.Success Then
                        Result.SetResponse(ResponseStatus.Success, 6, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTaxSuccess", String.Format("taxrulename={0}", TaxRuleRef.Name))

                        If _taxRules Is Nothing = False Then
                            _taxRules.Add(TaxRuleRef)
                        End If

                    Else
                        Result.SetResponse(ResponseStatus.Failure, 16, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTaxError", String.Format("taxrulename={0}", Name))
                        Result.AppendChild(ReturnValue)
                    End If

                Catch ex As Exception
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "CreateTaxRule", String.Format("The exception {0} occurred while attempting to create a Tax Rule.", ex.Message))

                    Result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    Result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Tax Rule: {0}.", ex.StackTrace)
                End Try
            End If

            Return Result
        End Function

        ''' <summary>
        ''' Sets the <see cref="TaxBand">Tax Band</see> that <paramref name="AccountId" /> should use as a default.
        ''' </summary>
        ''' <param name="TaxBandRef"></param>
        ''' <returns>A <see cref="Result" /> object.</returns>
        Public Function SetDefaultTaxBand(ByRef TaxBandRef As TaxBand) As Result
            Dim ReturnValue As New Result()
            Dim Result As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetDefaultTaxBand", String.Format("Attempting to set the Default Tax Band for Account Id {0}.", _accountId))

            Try
                ' If the Tax band is NULL remove the Value from the Account Settings
                If TaxBandRef Is Nothing Then
                    ReturnValue = ParentAccount.Billing.SetString("DefaultTaxBand", "")

                ElseIf TaxBands.Contains(TaxBandRef.Key) Then
                    Result = ParentAccount.Billing.SetInteger("DefaultTaxBand", TaxBandRef.TaxBandId)

                    If Result.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetDefaultTaxBand", String.Format("Successfully set the Default Tax Band to {0} for Account Id {1}.", TaxBandRef.TaxBandId, _accountId))

                        ReturnValue.SetResponse(ResponseStatus.Success, 7, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTaxSuccess", String.Format("taxbandname={0}", TaxBandRef.Name))
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetDefaultTaxBand", String.Format("Failed to set the Default Tax Band to {0} for Account Id {1}.", TaxBandRef.TaxBandId, _accountId))

                        ReturnValue.SetResponse(ResponseStatus.Failure, 10, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTaxError", String.Format("taxbandname={0}", TaxBandRef.Name))
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetDefaultTaxBand", String.Format("Unable to set the Default Tax Band for Account Id {0} as the specified Tax Band was not created by this Account.", _accountId))

                    ReturnValue.SetResponse(ResponseStatus.Failure, 9, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTaxError", String.Format("taxbandname={0}", TaxBandRef.Name))
                End If
            Catch ex As Exception
                Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "SetDefaultTaxBand", String.Format("The exception {0} occurred while attempting to set the Default Tax Band.", ex.Message))

                ReturnValue.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ReturnValue.AdvancedErrors = String.Format("The following exception occurred while attempting to set the Default Tax Band: {0}.", ex.StackTrace)
            End Try

            Return ReturnValue
        End Function

        Friend Function DetermineTaxBand() As TaxBand
            Dim ReturnValue As TaxBand
            Dim CountyCode As String = String.Empty
            Dim CountryCode As String = String.Empty
            Dim HasTaxCode As Boolean = False
            Dim TaxBandSetting As BillingSetting = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DetermineTaxBand", String.Format("Attempting to Determine the Tax Band for Account Id {0}.", _accountId))

            ReturnValue = Nothing
            TaxBandSetting = ParentAccount.Billing.GetSetting("TaxBand", SOLTAVIK.Base.Enumerators.DataTypeEnum.Integer)

            If TaxBandSetting Is Nothing = False Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DetermineTaxBand", String.Format("The Tax Band has been explicitly set for Account Id {0}, the Tax Band will not be determined.", _accountId))

                ' Get the Tax Band from the Parent Account
                ReturnValue = ParentAccount.Parent.Billing.Tax.TaxBands.Entry(Integer.Parse(TaxBandSetting.Value))
            Else
                If ParentAccount.HasParent Then

                    Try
                        CountyCode = ParentAccount.CountyCode
                        CountryCode = ParentAccount.CountryCode

                        HasTaxCode = (TaxCode <> String.Empty)
                        ReturnValue = TaxBand.Determine(ParentAccount.Parent, HasTaxCode, CountyCode, CountryCode)
                    Catch ex As Exception
                        Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "DetermineTaxBand", String.Format("The exception {0} occurred while attempting to determine the Tax Band.", ex.Message))
                    End Try
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DetermineTaxBand", String.Format("The Account {0} does not have a Parent unable to determine the Tax Band.", _accountId))
                End If
            End If

            Return ReturnValue
        End Function

        ''' <summary>
        ''' Sets the <see cref="TaxBand">Tax Band</see> that <paramref name="AccountId" /> should use.
        ''' </summary>
        ''' <param name="TaxBandRef"></param>
        ''' <returns>A <see cref="Result" /> object.</returns>
        Public Function SetTaxBand(ByRef TaxBandRef As TaxBand) As Result
            Dim ReturnValue As Result = Nothing

            Try
                If TaxBandRef IsNot Nothing Then
                    ReturnValue = ParentAccount.Billing.SetInteger("TaxBand", TaxBandRef.TaxBandId)
                Else
                    ReturnValue = ParentAccount.Billing.SetString("TaxBand", "")
                End If

            Catch ex As Exception
                Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "SetTaxBand", String.Format("The exception {0} occurred while attempting to set the Tax Band.", ex.Message))

                If ReturnValue Is Nothing Then ReturnValue = New Result()
                ReturnValue.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ReturnValue.AdvancedErrors = String.Format("The following exception occurred while attempting to set the Tax Band: {0}.", ex.StackTrace)
            End Try

            Return ReturnValue
        End Function

        Friend Function TaxRuleForCounty(ByVal AccountId As Integer, ByVal CountyCode As String, ByVal CountryCode As String) As TaxRule
            Dim ReturnValue As TaxRule = Nothing

            TaxRuleEngine.GetInstance.GetTaxRuleForCounty(AccountId, CountyCode, CountryCode, ReturnValue)

            Return ReturnValue
        End Function

        Friend Function TaxRuleForCountry(ByVal AccountID As Integer, ByVal CountryCode As String) As TaxRule
            Dim ReturnValue As TaxRule = Nothing

            TaxRuleEngine.GetInstance.GetTaxRuleForCountry(AccountID, CountryCode, ReturnValue)

            Return ReturnValue
        End Function

        Friend Function Delete() As Result
            Dim ReturnValue As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Tax Settings for Account Id {0}.", _accountId))

            ReturnValue = BillingEngine.GetInstance.DeleteTaxSettings(_accountId)

            Return ReturnValue
        End Function

#End Region
    End Class
End Namespace
