Option Strict On
Option Explicit On

Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

Namespace Billing
    ''' <summary>
    ''' Represents a Tax Band that can be assigned to a Tax Rule.
    ''' </summary>
    ''' <remarks>
    ''' A Tax Band defines a type of Tax (e.g VAT20, VAT10, Sales Tax) that is applied to a customers invoice
    ''' depending on the location that they are invoiced to/shipped to.
    ''' </remarks>
    Public NotInheritable Class TaxBand
        Inherits HelmDataObject

        Private Const ClassName As String = "TaxBand"

        Private _taxBandId As Integer
        Private _accountId As Integer

        Private _name As String
        Private _taxPercentage As Decimal
        Private _accounts As AccountCollection = Nothing
        Private _account As Account = Nothing

        ''' <summary>
        ''' Creates a Tax Band object.
        ''' </summary>
        ''' <remarks>
        ''' The constructor is only accessible within the scope of the Core Assembly to 
        ''' ensure that Tax Bands are created by the Factory and hence maintaining the consistency
        ''' of the Core as a whole.
        ''' </remarks>
        Friend Sub New(ByVal TaxBandId As Integer, ByVal AccountId As Integer, ByVal Name As String, ByVal TaxPercentage As Decimal, ByVal CreationDate As Date, ByVal LastModifiedDate As Date)
            MyBase.New(CreationDate, LastModifiedDate)
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

            ' An id of -1 marks a band that has not been stored yet. IsNew is set from it just
            ' below, and Save replaces it with the stored id once the engine write succeeds.
            _taxBandId = TaxBandId
            _accountId = AccountId
            _name = Name
            _taxPercentage = TaxPercentage

            ' Is the Tax Band new?
            IsNew = (TaxBandId = -1)
        End Sub

        ''' <summary>
        ''' Returns the Unique Identifier for the Tax Band.
        ''' </summary>
        ''' <value>
        ''' An integer containing the Tax Band Id.
        ''' </value>
        ''' <returns>An integer containing the Tax Band Id.</returns>
        Public ReadOnly Property TaxBandId() As Integer
            Get
                Return _taxBandId
            End Get
        End Property

        ''' <summary>
        ''' Returns the Unique Identifier for the Account that owns the Tax Band.
        ''' </summary>
        ''' <value>
        ''' An integer containing the Account Id.
        ''' </value>
        ''' <returns>An integer containing the Account Id.</returns>
        Public ReadOnly Property AccountId() As Integer
            Get
                Return _accountId
            End Get
        End Property

        ''' <summary>
        ''' Returns or sets the name of the Tax Band.
        ''' </summary>
        ''' <value>A string value containing the name of the Tax Band.</value>
        ''' <returns>A string value containing the name of the Tax Band.</returns>
        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal Value As String)
                ' IsDirty is raised only when the value really changes, so assigning the current
                ' name again does not force a write. The comparison is case-sensitive, so a change
                ' of case alone counts as a change.
                If (String.Compare(Value, _name) <> 0) Then
                    _name = Value
                    IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Returns or sets a decimal value containing the percentage value that will be applied to the total amount  
        ''' of the Statement/Invoice.
        ''' </summary>
        ''' <value>A decimal value containing the percentage value that will be applied.</value>
        ''' <returns> A decimal value containing the percentage value that will be applied.</returns>
        Public Property Percentage() As Decimal
            Get
                Return _taxPercentage
            End Get
            Set(ByVal Value As Decimal)
                ' Decimal.Compare compares numeric value only. Setting 20.00 on a band that holds
                ' 20 counts as no change: the stored 20 stays and the band is not marked dirty.
                If (Decimal.Compare(_taxPercentage, Value) <> 0) Then
                    _taxPercentage = Value
                    IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Returns a collection containing the Assigned Accounts.
        ''' </summary>
        ''' <Remarks>Accounts that have been Assigned the Tax Band.</Remarks>
        Private ReadOnly Property AssignedAccounts() As AccountCollection
            Get
                ' The assigned accounts are fetched from the engine only on first use. Later reads
                ' call Clean on the cached list instead of querying again, and Delete reads this
                ' property several times.
                If (_accounts Is Nothing) Then
                    _accounts = New AccountCollection()
                    TaxBandEngine.GetInstance().GetAccounts(_taxBandId, _accounts)
                Else
                    _accounts.Clean()
                End If

                Return _accounts
            End Get
        End Property

        ''' <summary>
        ''' Returns the Parent Account instance.
        ''' </summary>
        ''' <Remarks>
        ''' Access to the Parent Account is required due to the Account being the owner of all Global Objects, like the Base Currency.
        ''' </Remarks>
        ''' <value>An Account Object instance containing the Parent Account.</value>
        Private ReadOnly Property ParentAccount() As Account
            Get
                ' Loaded on first use and kept for the life of this object. _accountId never
                ' changes after construction, so the cached account always belongs to it.
                If (_account Is Nothing) Then
                    AccountEngine.GetInstance().GetAccount(_accountId, _account)
                End If

                Return _account
            End Get
        End Property

        ''' <summary>
        ''' Returns the unique key that identifies the the Tax Band object.
        ''' </summary>
        ''' <value>A string value that identifies the Tax Band.</value>
        ''' <returns>A string value that identifies the Tax Band.</returns>
        Public Overrides ReadOnly Property Key() As String
            Get
                ' The key is the id as text, e.g. "42", and a band not yet saved has the key "-1".
                ' TaxBandCollection.Contains looks bands up by the same text, so the two must stay
                ' in step.
                Return _taxBandId.ToString()
            End Get
        End Property

        ''' <summary>
        ''' Returns the Description identifying the Tax Band.
        ''' </summary>
        ''' <value>A string value containing the Description assigned to the Tax Band.</value>
        ''' <returns>A string value containing the Description assigned to the Tax Band.</returns>
        Public ReadOnly Property Description() As String
            Get
                ' Example: a band named "VAT20" at 20 percent gives "VAT20 (20%)". The percentage
                ' is turned into text with the current culture and keeps its decimal places, so
                ' 17.50 may show as "17.50" or "17,50".
                Description = Name & " (" & Percentage & "%)"
            End Get
        End Property

        ''' <summary>
        ''' Determines the Tax Band to be used based upon the customers Tax Rules and Tax Location.
        ''' </summary>
        ''' <param name="AccountRef">A Reference to an Account instance containing the Account the Tax Band should be determined for.</param>
        ''' <param name="HasTaxCode">A boolean flag indicating whether or not the child account has a Tax Code/Number .</param>
        ''' <param name="CountyCode">A string value containing the Tax County Code. This will be used to acquire the Rule matching the Tax County.</param>
        ''' <param name="CountryCode">A string value containing the Tax Country Code. This will be used to acquire the Rule matching the Tax Country.</param>
        ''' <returns>A Tax Band object instance containing the associated Tax Band.</returns>
        ''' <remarks>
        ''' The Tax Rule assigned to the customer can either be County specific, Country specific or just set to be the Default (a catch-all).
        ''' The order in which the rule is compared against depends upon the customers Tax Location and its configured default rule, if set.
        ''' <list>
        ''' <item>A Rule with the same County as the customers Tax Location is compared against.</item>
        ''' <item>
        ''' If no rule exists with the same County, a Rule with the same Country as the customers Tax Location is compared against.
        ''' E.g. If a customer is located in Leicester, England, a rule matching Leicester is compared against first, then a Rule for England.
        ''' </item>
        ''' <item>
        ''' If the customer has a default rule set, and no match for the County or Country has been determined, 
        ''' the Tax Band assigned to the default rule will be used.
        ''' </item>
        ''' </list>
        ''' If both the County Rule and Country Rule can't not be found and the customer has no default rule set, the Account Default Tax Band is used.
        ''' </remarks>
        Public Shared Function Determine(ByRef AccountRef As Account, ByVal HasTaxCode As Boolean, ByVal CountyCode As String, ByVal CountryCode As String) As TaxBand
            Dim rule As TaxRule = Nothing
            Determine = Nothing
            ' AccountRef is used here, before the Try, so a Nothing account raises to the caller
            ' instead of being logged.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Determine", String.Format("Attempting to Determine the Tax Band based upon Account Id {0}.", AccountRef.AccountId))

            ' Rules are tried from most to least specific: county, then country, then the
            ' account's default band. The county lookup receives the country code as well as the
            ' county code.
            Try
                ' Is there a county specific Tax Band?
                rule = AccountRef.Billing.Tax.TaxRuleForCounty(AccountRef.AccountId, CountyCode, CountryCode)
                If (rule Is Nothing) Then
                    ' Is there a country specific Tax Band?
                    rule = AccountRef.Billing.Tax.TaxRuleForCountry(AccountRef.AccountId, CountryCode)
                    If (rule Is Nothing) Then
                        ' No rules exist for the County or Country, therefore use the default Tax Band.
                        Determine = AccountRef.Billing.Tax.DefaultTaxBand
                    Else
                        ' Return the Tax Band associated to the Country Rule.
                        Determine = rule.Band
                    End If
                Else
                    ' Return the Tax Band associated to the County Rule.
                    Determine = rule.Band
                End If
            Catch ex As Exception
                ' Any failure is logged and swallowed, leaving Determine as Nothing, so callers
                ' must check for Nothing rather than catch an exception. Nothing is also returned
                ' when no rule matches and the account's default band is Nothing.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Determine", String.Format("The exception {0} occurred while attempting to determine the Tax Band.", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Saves the Tax Band object, either creating a new object or updating an existing object.
        ''' </summary>
        ''' <remarks>
        ''' The Tax Band object is converted into relational data and inserted into the database. If Insert Successful, the Unique Tax Band Id
        ''' is updated in the objects _unique member.
        ''' </remarks>
        Public Overrides Function Save() As Result
            Dim result As Result = Nothing
            Dim resultEx As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save the Tax Band.")

            ' The base class check runs first. If it does not succeed, its result is returned as
            ' is and the engine is never called.
            result = MyBase.Save()
            If (result.Status = ResponseStatus.Success) Then
                If (IsDirty() OrElse IsNew()) Then
                    Try
                        ' The timestamp is set before the engine save so the written data carries
                        ' it. It stays changed on this object even if the save fails.
                        LastModifiedDateUTC = DateTime.UtcNow
                        resultEx = TaxBandEngine.GetInstance.Save(Me)
                        If (resultEx.Status = ResponseStatus.Success) Then
                            ' The engine returns the stored id. For a new band this replaces -1,
                            ' so Key and any later Save or Delete use the stored id.
                            _taxBandId = resultEx.GetInteger

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Tax Band Id {0}.", _taxBandId))
                            result.SetResponse(ResponseStatus.Success, ResponseDetail.BillingTaxRetrieved, ResponseComponent.Generic, "BillingTaxSuccess", String.Format("taxbandname={0}", _name))
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Tax Band Id {0}.", _taxBandId))
                            result.SetResponse(ResponseStatus.Failure, ResponseDetail.BillingTaxSaveFailure, ResponseComponent.Generic, "BillingTaxError", String.Format("taxbandname={0}", _name))

                            ' Append the reason why the save failed.
                            result.AppendChild(resultEx)
                        End If
                    Catch Ex As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Tax Band.", Ex.Message))
                        result.SetResponse(ResponseStatus.Failure)
                        ' The exception message goes to the log and the stack trace to
                        ' AdvancedErrors on the returned result.
                        result.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Tax Band: {0}.", Ex.StackTrace)
                    End Try
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Tax Band Id {0}. A save is not required.", _taxBandId))
                    ' Still a success, but the detail tells callers that nothing was written.
                    result.SetResponse(ResponseStatus.Success, ResponseDetail.OperationNotRequired)
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Deletes the Tax Band from the database.
        ''' </summary>
        ''' <returns>A Result object instance containing the result of the operation.</returns>
        ''' <remarks>
        ''' The Tax Band cannot be deleted if either it is associated to any Accounts, including the Account that owns it, or any Rules.
        ''' </remarks>
        Public Overrides Function Delete() As Result
            ' Each check below runs only while this flag is still True. Once a check fails, result
            ' already holds the reason and no later step runs.
            Dim succeeded As Boolean = True
            Dim result As Result = Nothing
            Dim resultEx As Result = Nothing
            Dim ruleCollection As TaxRuleCollection

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Tax Band Id {0}.", _taxBandId))

            Try
                ' The base class check runs first, and a non-success result is returned unchanged.
                result = MyBase.Delete()
                If (result.Status = ResponseStatus.Success) Then
                    ' Does the default Tax Band for the account need to be changed?
                    If (AssignedAccounts.Count <> 0) Then
                        ' Is the default Tax Band the default for the Account that owns it?
                        If ((AssignedAccounts.Count = 1) AndAlso (AssignedAccounts(0).AccountId = _accountId)) Then
                            ' Does the default Account Tax Band need to be modified?
                            If (ParentAccount.Billing.Tax.DefaultTaxBand.TaxBandId = _taxBandId) Then
                                ' Being assigned only to the owning account does not block the
                                ' delete. If that account uses this band as its default, the
                                ' default is cleared here. This happens before the rule check
                                ' below, so the default is already cleared if the delete is then
                                ' refused because rules use the band.
                                resultEx = ParentAccount.Billing.Tax.SetDefaultTaxBand(Nothing)
                                If (resultEx.Status = ResponseStatus.Success) Then
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Default Tax Band Id {0} from Account Id {1}.", _taxBandId, _accountId))
                                Else
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Default Tax Band Id {0} from Account Id {1}.", _taxBandId, _accountId))
                                    succeeded = False
                                    result.AppendChild(resultEx)
                                End If
                            End If
                        Else
                            ' Reached when more than one account is assigned, or when the single
                            ' assigned account is not the owner. The delete is refused.
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Unable to delete Tax Band Id {0} as {1} Accounts are assigned this Tax Band.", _taxBandId, AssignedAccounts.Count))
                            ' The parameters are key=value pairs joined by "|", e.g.
                            ' "taxbandname=VAT20|accountcount=3".
                            result.SetResponse(ResponseStatus.Failure, ResponseDetail.BillingTaxDeleteFailureOtherAccountsAssigned, ResponseComponent.Generic, "BillingTaxError", String.Format("taxbandname={0}|accountcount={1}", _name, AssignedAccounts.Count))
                            succeeded = False
                        End If
                    End If

                    ' Are there any rules assigned?
                    If (succeeded) Then
                        ' Rules are looked up in the owning account's rule list by this band's id.
                        ' Any rule still using the band blocks the delete.
                        ruleCollection = ParentAccount.Billing.Tax.Rules.GetRulesFromTaxBand(_taxBandId)
                        If (ruleCollection.Count <> 0) Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Unable to delete Tax Band Id {0} as {1} Rules use this Tax Band.", _taxBandId, ruleCollection.Count))
                            result.SetResponse(ResponseStatus.Failure, ResponseDetail.BillingTaxDeleteFailureRulesConfigured, ResponseComponent.Generic, "BillingTaxError", String.Format("taxbandname={0}|rulecount={1}", _name, ruleCollection.Count))
                            succeeded = False
                        End If

                        If (succeeded) Then
                            ' Delete the Tax Band.
                            resultEx = TaxBandEngine.GetInstance.Delete(Me)
                            If (resultEx.Status = ResponseStatus.Success) Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Tax Band Id {0}.", _taxBandId))

                                ' Mark the object to be deleted from the collection.
                                result.SetResponse(ResponseStatus.Success, ResponseDetail.BillingTaxDeleted, ResponseComponent.Generic, "BillingTaxSuccess", String.Format("taxbandname={0}", _name))
                                ' IsDeleted is set only after the engine delete succeeds, so a
                                ' refused or failed delete leaves the band in place.
                                IsDeleted = True
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Tax Band Id {0}.", _taxBandId))
                                result.SetResponse(ResponseStatus.Failure, ResponseDetail.BillingTaxDeleteFailure, ResponseComponent.Generic, "BillingTaxError", String.Format("taxbandname={0}", _name))

                                ' Append the reason why the delete failed.
                                result.AppendChild(resultEx)
                            End If
                        End If
                    End If
                End If
            Catch Ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the Tax Band.", Ex.Message))
                result.SetResponse(ResponseStatus.Failure)
                ' As in Save, the message goes to the log and the stack trace to AdvancedErrors.
                result.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Tax Band: {0}.", Ex.StackTrace)
            End Try

            Return result
        End Function
    End Class
End Namespace
