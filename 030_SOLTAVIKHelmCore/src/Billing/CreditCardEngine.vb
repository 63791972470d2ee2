' Stores, loads, validates and deletes credit card records for an account. The database methods
' each open their own SQL connection from the billing connection string and run one stored
' procedure through BillingDB. Create encrypts the card number, keeps its first and last four
' digits in the clear, builds a CreditCard and leaves persistence to that object's Save. Save
' first runs CheckCompulsoryFields against the card's payment gateway template, then inserts or
' updates depending on IsNew and IsDirty. The read methods rebuild CreditCard objects from reader
' rows, turning stored tick counts back into UTC dates, and every method reports through a Result
' while objects travel through ByRef parameters.
Imports System.Data.SqlClient
Imports System.Text
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.Billing.Data
Imports SOLTAVIK.Helm.Core.Security

Namespace Billing

    ''' <summary>
    ''' Holds only shared members and is sealed, so callers use it as a set of static operations and
    ''' never as a base class.
    ''' </summary>
    Friend NotInheritable Class CreditCardEngine

#Region "Class Constants"

        ''' <summary>
        ''' Passed as the class tag in every Log.Debug and Log.Error call below, so log lines from
        ''' all methods can be filtered to this class.
        ''' </summary>
        Private Const ClassName As String = "CreditCardEngine"

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Private, so no code outside the class can create an instance; the shared methods are the
        ''' only way in.
        ''' </summary>
        Private Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub

#End Region

#Region "Public Methods"
        ''' <summary>
        ''' Creates a new Credit Card for the specified account.
        ''' </summary>
        ''' <param name="AccountId">A unique identifier of the account.</param>
        ''' <param name="CardTypeName">The card type which this credit card represents the account card name.</param>
        ''' <param name="FriendlyName">A friendly name for this credit card.</param>
        ''' <param name="CardNumber">The 15 or 16 digit card number as printed on the credit card.</param>
        ''' <param name="CardHolderName">The name of the credit card holder. This is usually printed on the credit card.</param>
        ''' <param name="HolderAddressLine1">The credit card holder's address line 1.</param>
        ''' <param name="HolderAddressLine2">The credit card holder's address line 2.</param>
        ''' <param name="HolderAddressLine3">The credit card holder's address line 3.</param>
        ''' <param name="HolderTown">The credit card holder's town.</param>
        ''' <param name="HolderCounty">The credit card holder's county.</param>
        ''' <param name="HolderCountyCode">The credit card holder's county codes.</param>
        ''' <param name="HolderCountryCode">The credit card holder's country code.</param>
        ''' <param name="HolderPostcode">The credit card holder's postcode.</param>
        ''' <param name="StartMonth">The card start month.</param>
        ''' <param name="StartYear">The card start year.</param>
        ''' <param name="ExpiryMonth">The card expiration month.</param>
        ''' <param name="ExpiryYear">The card expiration year.</param>
        ''' <param name="IssueNumber">The card issue number.</param>
        ''' <param name="IsDefault">True to indicate the card is default, false otherwise.</param>
        ''' <param name="CreditCardRef">A reference object which maintains a newly created credit card.</param>
        ''' <returns>A response object.</returns>
        Friend Shared Function Create(ByVal AccountId As Integer, _
                                      ByVal CardTypeName As String, _
                                      ByVal FriendlyName As String, _
                                      ByVal CardNumber As String, _
                                      ByVal CardHolderName As String, _
                                      ByVal HolderAddressLine1 As String, _
                                      ByVal HolderAddressLine2 As String, _
                                      ByVal HolderAddressLine3 As String, _
                                      ByVal HolderTown As String, _
                                      ByVal HolderCounty As String, _
                                      ByVal HolderCountyCode As String, _
                                      ByVal HolderCountryCode As String, _
                                      ByVal HolderPostcode As String, _
                                      ByVal StartMonth As Int16, _
                                      ByVal StartYear As Int16, _
                                      ByVal ExpiryMonth As Int16, _
                                      ByVal ExpiryYear As Int16, _
                                      ByVal IssueNumber As Int16, _
                                      ByVal IsDefault As Boolean, _
                                      ByRef CreditCardRef As CreditCard) As Result

            ' Stays Nothing until either the card's Save or the Catch block assigns it.
            Dim Res As Result = Nothing
            ' Read once so that the creation date and the last-modified date of the new card hold
            ' the same instant.
            Dim CreationDateUTC As DateTime = DateTime.UtcNow

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Credit Card.")

            Try
                ' The identifier -1 and an error count of 0 mark a card that has no database row
                ' yet. Only the encrypted number is kept as the full number; the prefix and suffix
                ' are plain substrings. For "1234567890123456" the prefix is Substring(0, 4) =
                ' "1234" and the suffix is Substring(12, 4) = "3456". A number shorter than four
                ' characters, or a null one, raises an exception that the Catch below turns into a
                ' Failure result.
                CreditCardRef = New CreditCard(-1, _
                                              AccountId, _
                                              CardTypeName, _
                                              FriendlyName, _
                                              CardEncryption.Encrypt(CardNumber), _
                                              CardNumber.Substring(0, 4), _
                                              CardNumber.Substring(CardNumber.Length - 4, 4), _
                                              CardHolderName, _
                                              HolderAddressLine1, _
                                              HolderAddressLine2, _
                                              HolderAddressLine3, _
                                              HolderTown, _
                                              HolderCounty, _
                                              HolderCountyCode, _
                                              HolderCountryCode, _
                                              HolderPostcode, _
                                              StartMonth, _
                                              StartYear, _
                                              ExpiryMonth, _
                                              ExpiryYear, _
                                              IssueNumber, _
                                              IsDefault, _
                                              0, CreationDateUTC, CreationDateUTC)

                ' The Result from the card's own Save becomes this method's result unchanged, so a
                ' validation or database failure reaches the caller as is.
                Res = CreditCardRef.Save()

                If (Res.Status = ResponseStatus.Success) Then
                    ' CreditCardId is read after Save, so it shows whatever identifier the card
                    ' holds once saving has finished.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Credit Card (Identity: {0}, Friendly Name: {1}) for Account Id {2}.", CreditCardRef.CreditCardId, CreditCardRef.FriendlyName, CreditCardRef.AccountId))
                Else
                    ' Uses the input FriendlyName and AccountId rather than the card object, so
                    ' the log line still carries the caller's values.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Credit Card {0} for Account Id {1}.", FriendlyName, AccountId))
                End If
            Catch ex As Exception
                ' Unlike the other methods, this catch takes every exception type, so encryption,
                ' substring and Save errors all end here instead of propagating.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Credit Card.", ex.Message))

                ' A fresh Result replaces any partial one, because the exception may have been
                ' raised before Save returned anything.
                Res = New Result()
                Res.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ' Only the stack trace goes into AdvancedErrors; the exception message appears
                ' solely in the log line above.
                Res.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Credit Card: {0}.", ex.StackTrace)
            End Try

            Return Res
        End Function

        ''' <summary>
        ''' Gets a previously stored Credit Card.
        ''' </summary>
        ''' <param name="CreditCardId">A unique identifier of the Credit Card</param>
        ''' <returns>A response object.</returns>
        Friend Shared Function GetCreditCard(ByVal CreditCardId As Integer, ByRef CreditCardRef As CreditCard) As Result
            ' Created up front so that the not-found and SQL-error branches have an object to set
            ' a response on.
            Dim Res As Result = New Result()
            Dim Connection As SqlConnection = New SqlConnection()
            ' Filled by the BillingDB call through its ByRef parameter; it stays Nothing if that
            ' call does not assign it, which the Finally block checks.
            Dim DR As IDataReader = Nothing
            Dim ReturnValue As Integer = 0

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetCreditCard", "Attempting to retrieve a Credit Card from the database.")

            ' The connection string comes from the BillingData singleton on each call, so all
            ' billing methods share one configuration source.
            Connection.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                Connection.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetCreditCard", String.Format("Executing stored procedure Billing_CreditCardGet with parameters (@CreditCardId: {0}).", CreditCardId))

                ' A return value of 0 is the only one treated as success; any other value skips
                ' the reading block and returns Res as it was constructed.
                ReturnValue = BillingDB.Billing_CreditCardGet(Connection, CreditCardId, DR)

                If (ReturnValue = 0) Then
                    ' Only the first row is read, since one card identifier is expected to match
                    ' at most one row.
                    Dim blnRead As Boolean = DR.Read()

                    If (blnRead) Then
                        ' Each column is converted with CInt, CStr, CShort, CBool or CByte, so a
                        ' NULL column makes the conversion throw InvalidCastException, which the
                        ' SqlException handler does not catch; the Finally block still closes the
                        ' connection. CreationDate and LastModifiedDate hold tick counts, for
                        ' example 864000000000 ticks is one day after DateTime.MinValue, and are
                        ' marked UTC to match how Create and Save write them.
                        CreditCardRef = New CreditCard(CInt(DR("CreditCardId")), _
                                                      CInt(DR("AccountId")), _
                                                      CStr(DR("CardTypeName")), _
                                                      CStr(DR("FriendlyName")), _
                                                      CStr(DR("CardNumber")), _
                                                      CStr(DR("CardNumberPrefix")), _
                                                      CStr(DR("CardNumberSuffix")), _
                                                      CStr(DR("CardHolderName")), _
                                                      CStr(DR("HolderAddressLine1")), _
                                                      CStr(DR("HolderAddressLine2")), _
                                                      CStr(DR("HolderAddressLine3")), _
                                                      CStr(DR("HolderTown")), _
                                                      CStr(DR("HolderCounty")), _
                                                      CStr(DR("HolderCountyCode")), _
                                                      CStr(DR("HolderCountryCode")), _
                                                      CStr(DR("HolderPostcode")), _
                                                      CShort(DR("StartMonth")), _
                                                      CShort(DR("StartYear")), _
                                                      CShort(DR("ExpiryMonth")), _
                                                      CShort(DR("ExpiryYear")), _
                                                      CShort(DR("IssueNumber")), _
                                                      CBool(DR("IsDefault")), _
                                                      CByte(DR("ErrorCount")), _
                                                      New DateTime(CLng(DR("CreationDate")), DateTimeKind.Utc), _
                                                      New DateTime(CLng(DR("LastModifiedDate")), DateTimeKind.Utc))

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetCreditCard", "The stored procedure Billing_CreditCardGet executed successfully.")

                        ' Success code 2 is the same success code that GetCreditCards, Save and
                        ' Delete use.
                        Res.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_CreditCardGet")
                    Else
                        ' No row for the identifier gives a Failure with code 3 under a different
                        ' resource set and key from the SQL-error failure below; CreditCardRef is
                        ' left unassigned in this case.
                        Res.SetResponse(ResponseStatus.Failure, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingMakePaymentError")
                    End If

                    ' Closed here only on the successful-call path; the Finally block disposes the
                    ' reader on every path.
                    DR.Close()
                End If
            Catch sqlEx As SqlException
                ' The summary line is written first, then one line per SqlError so each server
                ' error keeps its procedure name and number.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetCreditCard", "The stored procedure Billing_CreditCardGet failed with the following exceptions...")

                Res.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_CreditCardGet")

                For Each x As SqlError In sqlEx.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetCreditCard", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", x.Procedure, x.Number, x.Message))
                Next

                ' The card identifier is included so the failing lookup can be matched to its
                ' request.
                Res.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Credit Card Id: {0}: {1}", CreditCardId, sqlEx.StackTrace)
            Finally
                ' Guarded because the reader is never assigned when opening the connection or
                ' running the procedure fails.
                If (Not DR Is Nothing) Then
                    DR.Dispose()
                End If

                ' The connection is closed and disposed only while it is open; a connection whose
                ' Open failed skips both calls.
                If (Connection.State = ConnectionState.Open) Then
                    Connection.Close()
                    Connection.Dispose()
                End If
            End Try

            Return Res
        End Function

        ''' <summary>
        ''' Gets all existing Credit Card(s) for the specified account.
        ''' </summary>
        ''' <param name="AccountId">A unique identifier of the account.</param>
        ''' <param name="CreditCardsRef">A reference object which maintains the returned credit card(s) if there is a successful call.</param>
        ''' <returns>A response object.</returns>
        Friend Shared Function GetCreditCards(ByVal AccountId As Integer, ByRef CreditCardsRef As CreditCardCollection) As Result
            ' Starts in its default state; only the successful-call path and the SQL-error path
            ' set a response.
            Dim Res As Result = New Result()
            Dim Connection As SqlConnection = New SqlConnection()
            ' Reused for every row; each iteration assigns a new CreditCard, so items added
            ' earlier are not overwritten.
            Dim CreditCard As CreditCard = Nothing
            Dim DR As IDataReader = Nothing
            Dim ReturnValue As Integer

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetCreditCards", "Attempting to retrieve Credit Cards from the database.")

            Connection.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                Connection.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetCreditCards", String.Format("Executing stored procedure Billing_CreditCardsGet with parameters (@AccountId: {0}).", AccountId))

                ' Rows for the account come back through DR; a non-zero return value skips reading
                ' and leaves CreditCardsRef untouched.
                ReturnValue = BillingDB.Billing_CreditCardsGet(Connection, AccountId, DR)

                If (ReturnValue = 0) Then
                    ' Loops until Read returns False, so an account with no cards adds nothing and
                    ' still reaches the success response below.
                    Do While DR.Read()
                        ' Same column-to-constructor mapping as GetCreditCard, with stored ticks
                        ' rebuilt as UTC dates and the same InvalidCastException on NULL columns.
                        CreditCard = New CreditCard(CInt(DR("CreditCardId")), _
                                                    CInt(DR("AccountId")), _
                                                    CStr(DR("CardTypeName")), _
                                                    CStr(DR("FriendlyName")), _
                                                    CStr(DR("CardNumber")), _
                                                    CStr(DR("CardNumberPrefix")), _
                                                    CStr(DR("CardNumberSuffix")), _
                                                    CStr(DR("CardHolderName")), _
                                                    CStr(DR("HolderAddressLine1")), _
                                                    CStr(DR("HolderAddressLine2")), _
                                                    CStr(DR("HolderAddressLine3")), _
                                                    CStr(DR("HolderTown")), _
                                                    CStr(DR("HolderCounty")), _
                                                    CStr(DR("HolderCountyCode")), _
                                                    CStr(DR("HolderCountryCode")), _
                                                    CStr(DR("HolderPostcode")), _
                                                    CShort(DR("StartMonth")), _
                                                    CShort(DR("StartYear")), _
                                                    CShort(DR("ExpiryMonth")), _
                                                    CShort(DR("ExpiryYear")), _
                                                    CShort(DR("IssueNumber")), _
                                                    CBool(DR("IsDefault")), _
                                                    CByte(DR("ErrorCount")), _
                                                    New DateTime(CLng(DR("CreationDate")), DateTimeKind.Utc), _
                                                    New DateTime(CLng(DR("LastModifiedDate")), DateTimeKind.Utc))

                        ' Rows are appended to the collection the caller passed in; it is not
                        ' cleared first, so existing items stay ahead of the new ones and the
                        ' caller must supply a non-null collection.
                        CreditCardsRef.Add(CreditCard)
                    Loop

                    DR.Close()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetCreditCards", "The stored procedure Billing_CreditCardsGet executed successfully.")

                    ' Set once after all rows are read, so it reports success for zero rows as
                    ' well as for many.
                    Res.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_CreditCardsGet")
                End If
            Catch sqlEx As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetCreditCards", "The stored procedure Billing_CreditCardsGet failed with the following exceptions...")

                Res.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_CreditCardsGet")

                For Each x As SqlError In sqlEx.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetCreditCards", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", x.Procedure, x.Number, x.Message))
                Next

                ' Includes the account identifier so the failing lookup can be traced.
                Res.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Credit Card's for Account Id: {0}: {1}", AccountId, sqlEx.StackTrace)
            Finally
                ' Same cleanup as GetCreditCard: the reader is disposed only if the procedure
                ' assigned it, and the connection only if it reached the open state.
                If (Not DR Is Nothing) Then
                    DR.Dispose()
                End If

                If (Connection.State = ConnectionState.Open) Then
                    Connection.Close()
                    Connection.Dispose()
                End If
            End Try

            Return Res
        End Function

        ''' <summary>
        ''' Saves an instance of the Credit Card.
        ''' </summary>
        ''' <param name="CreditCardRef">A reference object which maintains the credit card being saved.</param>
        ''' <returns>A response object.</returns>
        Friend Shared Function Save(ByRef CreditCardRef As CreditCard) As Result
            ' Replaced straight away by the validation result, so this initial object is never
            ' returned.
            Dim Res As Result = New Result()
            Dim Connection As SqlConnection = New SqlConnection()
            ' Collects a readable parameter list for the debug log only; it is never sent to the
            ' database.
            Dim Parameters As StringBuilder = New StringBuilder()
            ' Receives the new row's identifier from the insert procedure through its ByRef
            ' parameter.
            Dim Identity As Integer = 0
            Dim ResultCode As Integer = 0
            Dim ReturnValue As Integer = 0

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Credit Card data to the database.")

            ' Validation runs before any database work, and its Result object is the one later
            ' updated with the database outcome.
            Res = CheckCompulsoryFields(CreditCardRef)

            ' On validation failure no connection is opened and the validation Result, with its
            ' code and message, goes straight back.
            If (Res.Status = ResponseStatus.Success) = True Then
                ' IsNew selects the insert path; otherwise IsDirty decides whether an update is
                ' needed at all.
                If (CreditCardRef.IsNew = True) Then
                    Connection.ConnectionString = BillingData.GetInstance().GetConnStr()

                    Try
                        Parameters.AppendFormat("(@AccountId: {0}, @CardTypeName: {1}, ", CreditCardRef.AccountId, CreditCardRef.CardTypeName)
                        ' The card number appears in the log only as prefix, eight asterisks and
                        ' suffix, for example "1234********3456", so the full number is never
                        ' written to the log.
                        Parameters.AppendFormat("@FriendlyName: {0}, @CardNumber: {1}********{2}, ", CreditCardRef.FriendlyName, CreditCardRef.CardPrefix, CreditCardRef.CardSuffix)
                        Parameters.AppendFormat("@CardNumberPrefix: {0}, @CardNumberSuffix: {1}, ", CreditCardRef.CardPrefix, CreditCardRef.CardSuffix)
                        Parameters.AppendFormat("@CardHolderName : {0}, @HolderAddressLine1: {1}, ", CreditCardRef.CardHolderName, CreditCardRef.HolderAddressLine1)
                        Parameters.AppendFormat("@HolderAddressLine2: {0}, @HolderAddressLine3: {1}, ", CreditCardRef.HolderAddressLine2, CreditCardRef.HolderAddressLine3)
                        Parameters.AppendFormat("@HolderTown: {0}, @HolderPostcode: {1}, ", CreditCardRef.HolderTown, CreditCardRef.HolderPostcode)
                        Parameters.AppendFormat("@HolderCounty: {0}, @HolderCountyCode: {1}, ", CreditCardRef.HolderCounty, CreditCardRef.HolderCountyCode)
                        Parameters.AppendFormat("@HolderCountryCode: {0}, @StartMonth: {1}, ", CreditCardRef.HolderCountryCode, CreditCardRef.StartMonth)
                        Parameters.AppendFormat("@StartYear: {0}, @ExpiryMonth: {1}, ", CreditCardRef.StartYear, CreditCardRef.ExpiryMonth)
                        Parameters.AppendFormat("@ExpiryYear: {0}, @IssueNumber: {1}, ", CreditCardRef.ExpiryYear, CreditCardRef.IssueNumber)
                        Parameters.AppendFormat("@IsDefault: {0}, @ErrorCount: {1}, ", CreditCardRef.IsDefault, CreditCardRef.ErrorCount)
                        ' The creation date is logged and sent as ticks, the same unit
                        ' GetCreditCard turns back into a UTC DateTime.
                        Parameters.AppendFormat("@CreationDate: {0})", CreditCardRef.CreationDateUTC.Ticks)

                        ' The connection opens after the log text is built, so a formatting error
                        ' cannot leave an open connection behind.
                        Connection.Open()

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_CreditCardAdd with parameters {0}.", Parameters.ToString()))

                        ' Identity and ResultCode are ByRef outputs from the insert procedure;
                        ' only Identity is used afterwards.
                        ReturnValue = BillingDB.Billing_CreditCardAdd(Connection, CreditCardRef.AccountId, _
                                                                      CreditCardRef.CardTypeName, _
                                                                      CreditCardRef.FriendlyName, _
                                                                      CreditCardRef.CardNumber(False), _
                                                                      CreditCardRef.CardPrefix, _
                                                                      CreditCardRef.CardSuffix, _
                                                                      CreditCardRef.CardHolderName, _
                                                                      CreditCardRef.HolderAddressLine1, _
                                                                      CreditCardRef.HolderAddressLine2, _
                                                                      CreditCardRef.HolderAddressLine3, _
                                                                      CreditCardRef.HolderTown, _
                                                                      CreditCardRef.HolderPostcode, _
                                                                      CreditCardRef.HolderCounty, _
                                                                      CreditCardRef.HolderCountyCode, _
                                                                      CreditCardRef.HolderCountryCode, _
                                                                      CreditCardRef.StartMonth, _
                                                                      CreditCardRef.StartYear, _
                                                                      CreditCardRef.ExpiryMonth, _
                                                                      CreditCardRef.ExpiryYear, _
                                                                      CreditCardRef.IssueNumber, _
                                                                      CreditCardRef.IsDefault, _
                                                                      CreditCardRef.ErrorCount, _
                                                                      CreditCardRef.CreationDateUTC.Ticks, Identity, ResultCode)


                        ' Only a zero return value marks success; any other value leaves the
                        ' validation success response in Res.
                        If (ReturnValue = 0) Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_CreditCardAdd executed successfully.")

                            Res.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_CreditCardAdd")
                            ' The new row identifier goes back to the caller inside the Result;
                            ' CreditCardRef.CreditCardId is not changed here.
                            Res.SetInteger(Identity)

                            ' Clearing both flags means a second Save call on the same object
                            ' takes the no-change branch and does not insert again.
                            CreditCardRef.IsNew = False
                            CreditCardRef.IsDirty = False
                        End If
                    Catch sqlEx As SqlException
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_CreditCardAdd failed with the following exceptions...")
                        Res.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_CreditCardAdd")

                        For Each x As SqlError In sqlEx.Errors
                            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", x.Procedure, x.Number, x.Message))
                        Next

                        ' Unlike the read methods, the insert and update failures record both the
                        ' exception message and the stack trace.
                        Res.AdvancedErrors = String.Format("An exception occurred while attempting to add a Credit Card: {0}:- {1}", sqlEx.Message, sqlEx.StackTrace)
                    Finally
                        If (Connection.State = ConnectionState.Open) Then
                            Connection.Close()
                            Connection.Dispose()
                        End If
                    End Try
                Else
                    ' An object that is neither new nor dirty skips the database and returns the
                    ' validation success result unchanged.
                    If (CreditCardRef.IsDirty = True) Then
                        Connection.ConnectionString = BillingData.GetInstance().GetConnStr()

                        Try
                            ' The update log and call omit the card type name, the prefix, the
                            ' suffix and the creation date; these are not passed to the update
                            ' procedure.
                            Parameters.AppendFormat("(@CreditCardId: {0}, @Account: {1}, ", CreditCardRef.CreditCardId, CreditCardRef.AccountId)
                            Parameters.AppendFormat("@FriendlyName: {0}, @CardNumber: {1}********{2}, ", CreditCardRef.FriendlyName, CreditCardRef.CardPrefix, CreditCardRef.CardSuffix)
                            Parameters.AppendFormat("@CardHolderName: {0}, @HolderAddressLine1: {1}, ", CreditCardRef.CardHolderName, CreditCardRef.HolderAddressLine1)
                            Parameters.AppendFormat("@HolderAddressLine2: {0}, @HolderAddressLine3: {1}, ", CreditCardRef.HolderAddressLine2, CreditCardRef.HolderAddressLine3)
                            Parameters.AppendFormat("@HolderTown: {0}, @HolderPostCode: {1}, ", CreditCardRef.HolderTown, CreditCardRef.HolderPostcode)
                            Parameters.AppendFormat("@HolderCounty: {0}, @HolderCountyCode: {1}, ", CreditCardRef.HolderCounty, CreditCardRef.HolderCountyCode)
                            Parameters.AppendFormat("@HolderCountryCode: {0}, @StartMonth: {1}, ", CreditCardRef.HolderCountryCode, CreditCardRef.StartMonth)
                            Parameters.AppendFormat("@StartYear: {0}, @ExpiryMonth: {1}, ", CreditCardRef.StartYear, CreditCardRef.ExpiryMonth)
                            Parameters.AppendFormat("@ExpiryYear: {0}, @IssueNumber: {1}, ", CreditCardRef.ExpiryYear, CreditCardRef.IssueNumber)
                            Parameters.AppendFormat("@IsDefault: {0}, @ErrorCount: {1}, ", CreditCardRef.IsDefault, CreditCardRef.ErrorCount)
                            ' The update sends the last-modified date as ticks in place of the
                            ' creation date that the insert uses.
                            Parameters.AppendFormat("@LastModifiedDate: {0})", CreditCardRef.LastModifiedDateUTC.Ticks)

                            Connection.Open()

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure Billing_CreditCardUpdate with parameters {0}.", Parameters.ToString()))

                            ' Only ResultCode is returned through a ByRef parameter; the existing
                            ' CreditCardId identifies the row to update.
                            ReturnValue = BillingDB.Billing_CreditCardUpdate(Connection, CreditCardRef.CreditCardId, _
                                                                             CreditCardRef.AccountId, _
                                                                             CreditCardRef.FriendlyName, _
                                                                             CreditCardRef.CardNumber(False), _
                                                                             CreditCardRef.CardHolderName, _
                                                                             CreditCardRef.HolderAddressLine1, _
                                                                             CreditCardRef.HolderAddressLine2, _
                                                                             CreditCardRef.HolderAddressLine3, _
                                                                             CreditCardRef.HolderTown, _
                                                                             CreditCardRef.HolderPostcode, _
                                                                             CreditCardRef.HolderCounty, _
                                                                             CreditCardRef.HolderCountyCode, _
                                                                             CreditCardRef.HolderCountryCode, _
                                                                             CreditCardRef.StartMonth, _
                                                                             CreditCardRef.StartYear, _
                                                                             CreditCardRef.ExpiryMonth, _
                                                                             CreditCardRef.ExpiryYear, _
                                                                             CreditCardRef.IssueNumber, _
                                                                             CreditCardRef.IsDefault, _
                                                                             CreditCardRef.ErrorCount, _
                                                                             CreditCardRef.LastModifiedDateUTC.Ticks, _
                                                                             ResultCode)

                            ' As with the insert, only a zero return value sets the success
                            ' response and clears the flags.
                            If (ReturnValue = 0) Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_CreditCardUpdate executed successfully.")

                                Res.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_CreditCardUpdate")
                                ' The existing identifier is put into the Result, so callers read
                                ' the identifier the same way after an insert or an update.
                                Res.SetInteger(CreditCardRef.CreditCardId)

                                CreditCardRef.IsNew = False
                                CreditCardRef.IsDirty = False
                            End If
                        Catch sqlEx As SqlException
                            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure Billing_CreditCardUpdate failed with the following exceptions...")

                            Res.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_CreditCardUpdate")

                            For Each x As SqlError In sqlEx.Errors
                                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", x.Procedure, x.Number, x.Message))
                            Next

                            Res.AdvancedErrors = String.Format("An exception occurred while attempting to update a Credit Card: {0}:- {1}", sqlEx.Message, sqlEx.StackTrace)
                        Finally
                            If (Connection.State = ConnectionState.Open) Then
                                Connection.Close()
                                Connection.Dispose()
                            End If
                        End Try
                    Else
                        'No changes made to the object so do nothing.
                    End If
                End If
            Else
                'Compulsory fields missing so...
                'Should be handled via the calling function.
            End If

            Return Res
        End Function

        ''' <summary>
        ''' Permanently deletes Credit Card data from the backend database.
        ''' </summary>
        ''' <param name="CreditCardRef">A reference object which maintains the credit card being deleted.</param>
        ''' <returns>An instance of the Result class.</returns>
        Friend Shared Function Delete(ByRef CreditCardRef As CreditCard) As Result
            ' Default Result; it is set only on success or on a SqlException, so a non-zero return
            ' value leaves it unset.
            Dim Res As Result = New Result()
            Dim Connection As SqlConnection = New SqlConnection()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Credit Card from the database.")

            Connection.ConnectionString = BillingData.GetInstance().GetConnStr()

            Try
                Dim ReturnValue As Integer
                Dim Identity As Integer

                Connection.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure Billing_CreditCardDelete with parameters (@CreditCardId: {0}).", CreditCardRef.CreditCardId))

                ' Only CreditCardId is sent; the other fields of CreditCardRef play no part in the
                ' delete, and the object itself is not changed here.
                ReturnValue = BillingDB.Billing_CreditCardDelete(Connection, CreditCardRef.CreditCardId, Identity)

                ' A non-zero return value skips the success response and falls through to the
                ' connection cleanup.
                If (ReturnValue = 0) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_CreditCardDelete executed successfully.")

                    Res.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_CreditCardDelete")
                End If
            Catch sqlEx As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure Billing_CreditCardDelete failed with the following exceptions...")

                ' Failure code 3 for a SQL error, matching the failure code that the other
                ' database methods use.
                Res.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_CreditCardDelete")

                For Each x As SqlError In sqlEx.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", x.Procedure, x.Number, x.Message))
                Next

                Res.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Credit Card: {0}", sqlEx.StackTrace)
            Finally
                If (Connection.State = ConnectionState.Open) Then
                    Connection.Close()
                    Connection.Dispose()
                End If
            End Try

            Return Res
        End Function

        ''' <summary>
        ''' Checks Credit Card Data to see if all compulsory fields have been completed.
        ''' </summary>
        ''' <param name="CreditCardObj"> A reference to the CreditCard Being Saved.</param>
        ''' <returns>A response object.</returns>
        ''' <remarks>
        ''' If any of the compulsory fields are missed out then data validation error code is returned.
        ''' </remarks>
        Friend Shared Function CheckCompulsoryFields(ByVal CreditCardObj As CreditCard) As Result


            'Confirm Card Start Date, Card Expiry Date, Card Issue Number requirements based on Gateway Template
            Dim strCreditCardType As String = CreditCardObj.CardTypeName
            ' Stays Nothing when the card has no gateway, in which case validation passes without
            ' any checks.
            Dim PaymentGateway As DirectPaymentGateway = Nothing
            Dim GatewayTemplate As DirectPaymentGatewayTemplate
            ' Starts as a success, and each failing check below overwrites the previous response,
            ' so the last failing check decides the returned code.
            Dim Result As New Result
            Dim PropertyCollection As DirectPaymentGatewayTemplatePropertyCollection
            Dim CreditCardTypeProperty As DirectPaymentGatewayTemplateProperty = Nothing


            'Assume success at the start
            Result.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingCreditCardSuccess", String.Format("Data Correct For Card Type={0}", CreditCardObj.CardTypeName))

            ' Requirements for start date, expiry date and issue number come from the gateway's
            ' template, not from fixed rules in this class.
            PaymentGateway = CreditCardObj.PaymentGateway
            If Not PaymentGateway Is Nothing Then
                'Get the Gateway Template
                GatewayTemplate = PaymentGateway.GatewayTemplate()
                ' A gateway without a template is reported as Failure code 7, while a missing
                ' gateway counts as valid.
                If Not GatewayTemplate Is Nothing Then
                    'Get Cc properties
                    PropertyCollection = GatewayTemplate.TemplateCardTypes()

                    'For each Property test compliance
                    If PropertyCollection.Contains("CreditCardType" & CreditCardObj.CardTypeName, CreditCardTypeProperty) Then
                        'Check Start date first
                        If CreditCardTypeProperty.StartDateRequired And (CreditCardObj.StartMonth = 0 Or CreditCardObj.StartYear = 0) Then
                            ' Zero in either the month or the year counts as missing, so month 5
                            ' with year 0 still fails. VB's And evaluates both sides, which is
                            ' harmless here because both sides are simple comparisons.
                            Result.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingCreditCardError", String.Format("Start Date Required For Card Type={0}", CreditCardObj.CardTypeName))
                            Result.AdvancedErrors = String.Format("Card Type:={0}", CreditCardObj.CardTypeName)
                        End If

                        'Check End Date
                        If CreditCardTypeProperty.EndDateRequired And (CreditCardObj.ExpiryMonth = 0 Or CreditCardObj.ExpiryYear = 0) Then
                            ' Overwrites a start-date failure, so when both dates are missing the
                            ' caller sees code 2.
                            Result.SetResponse(ResponseStatus.Failure, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingCreditCardError", String.Format("End Date Required For Card Type={0}", CreditCardObj.CardTypeName))
                            Result.AdvancedErrors = String.Format("Card Type:={0}", CreditCardObj.CardTypeName)
                        End If

                        'Check Issue Number
                        If CreditCardTypeProperty.IssueNumberRequired And CreditCardObj.IssueNumber = 0 Then
                            ' When the start date, the expiry date and the issue number are all
                            ' missing, the result carries only this code 3 issue-number failure.
                            Result.SetResponse(ResponseStatus.Failure, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingCreditCardError", String.Format("Issue Number Required For Card Type={0}", CreditCardObj.CardTypeName))
                            Result.AdvancedErrors = String.Format("Card Type:={0}", CreditCardObj.CardTypeName)
                        End If
                    End If
                Else
                    'PaymentGateway.GatewayTemplate() returned a null (Shouldn't happen as should throw exception usually)
                    Result.SetResponse(ResponseStatus.Failure, 7, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingCreditCardError", String.Format("CardType={0}", CreditCardObj.CardTypeName))
                End If
            End If

            ' The lookup key is "CreditCardType" joined to the card type name, for example
            ' "CreditCardTypeX". A type with no entry in the template's collection skips all three
            ' checks and returns the initial success.
            Return Result

        End Function

#End Region

    End Class

End Namespace
