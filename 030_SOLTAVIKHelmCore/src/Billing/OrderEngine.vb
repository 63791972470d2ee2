' Loads, saves and deletes billing orders through the BillingDB stored procedure wrappers and
' reports each outcome as a Response.Result. GetInstance hands out one shared OrderEngine.
' GetOrder, GetOrders, Save and Delete each open their own SqlConnection and run one stored
' procedure. A zero return value becomes a success response, and a SqlException becomes a failure
' response with every SQL error logged. The read paths build an Order from each reader row, and
' the columns read depend on that row's Status.
Imports System.Data.SqlClient
Imports System.Text
Imports SOLTAVIK.Helm.Diagnostics

Namespace Billing

    ''' <summary>
    ''' Handles all database operations with respect to the Orders.
    ''' </summary>
    Public Class OrderEngine

#Region " Constants, Member Variables, Constructors & Destructors "

        ''' <summary>
        ''' Holds the shared instance handed out by GetInstance. It stays Nothing until the first
        ''' call and is assigned nowhere else.
        ''' </summary>
        Private Shared _engine As OrderEngine

        ''' <summary>
        ''' Passed as the class argument of every Log call in this class, so log entries can be
        ''' filtered by class.
        ''' </summary>
        Private Const CLASS_NAME As String = "OrderEngine"

        ''' <summary>
        ''' Constructs this global object.
        ''' </summary>
        Private Sub New()
            ' The constructor is private, so GetInstance is the only way to obtain an OrderEngine.
            ' It does nothing but write a debug log entry.
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")
        End Sub

#End Region


#Region " Singleton methods "

        ''' <summary>
        ''' Lazily creates the single instance on first use. Every later call returns that same
        ''' object, because _engine is only assigned here.
        ''' </summary>
        Public Shared Function GetInstance() As OrderEngine
            If (_engine Is Nothing) Then _engine = New OrderEngine()
            Return _engine
        End Function

#End Region

        ''' <summary>
        ''' Gets a particular Order, identified by its Id.
        ''' <seealso cref="Order" />
        ''' </summary>
        ''' <param name="OrderId">Holds the Id of the Order to be loaded.</param>
        ''' <param name="OrderRef">Passed as reference, will hold the Order that will be loaded from the database.</param>
        Public Function GetOrder(ByVal OrderId As Integer, ByRef OrderRef As Order) As Response.Result
            ' The result is changed only by SetResponse, either after a zero return value or in
            ' the SqlException handler. A non-zero return value leaves the result exactly as
            ' constructed.
            Dim result As Response.Result = New Response.Result()

            Dim dbConn As SqlConnection = New SqlConnection()
            ' Starts as Nothing so the Finally block can tell whether a reader was ever assigned
            ' before disposing it.
            Dim dr As IDataReader = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrder", "Attempting to retrieve a Signup from the database.")
            ' The connection string comes from the HelmData singleton. Because this happens before
            ' the Try, an exception raised here reaches the caller directly instead of becoming a
            ' Failure result.
            dbConn.ConnectionString = Core.Data.HelmData.GetInstance().GetConnStr()

            Try
                dbConn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrder", String.Format("Executing stored procedure Billing_OrderGet with parameters (@OrderId: {0}).", OrderId))
                ' Billing_OrderGet receives the open connection and the OrderId and fills dr. The
                ' Integer it returns gates the row reading below, and only 0 leads to reading and
                ' a Success response.
                Dim retVal As Integer = BillingDB.Billing_OrderGet(dbConn, OrderId, dr)

                ' Looks like the stored procedure executed fine, let's take a look at the return value.
                If retVal = 0 Then
                    ' Looks good, let's take a look at the dataset provided
                    If dr.Read() Then
                        ' The Status column is converted with CByte. A value of 0 selects the
                        ' reduced mapping, and any other value reads every amount, rate and tax
                        ' column. Example: a row with Status 0, NetAmount 50 and GrossAmount 60
                        ' yields an Order whose net amount slot holds VoidValue.VoidInteger but
                        ' whose gross amount is 60.
                        If CByte(dr("Status")) = 0 Then
                            ' In the reduced mapping only the ids, FriendlyName, Status,
                            ' PromotionCode, GrossAmount and the two dates come from the row. The
                            ' tax band name gets the fixed literal, and the other numeric slots
                            ' get VoidValue.VoidInteger. Dates are stored as tick counts, and New
                            ' DateTime(ticks, DateTimeKind.Utc) rebuilds them and marks them as
                            ' UTC.
                            OrderRef = New Order( _
                                dr("OrderId"), _
                                dr("ResellerId"), _
                                dr("AccountId"), _
                                dr("FriendlyName"), _
                                dr("Status"), _
                                Structures.VoidValue.VoidInteger, _
                                Structures.VoidValue.VoidInteger, _
                                Structures.VoidValue.VoidInteger, _
                                dr("PromotionCode"), _
                                Structures.VoidValue.VoidInteger, _
                                Structures.VoidValue.VoidInteger, _
                                "!$%NULL%$!", _
                                Structures.VoidValue.VoidInteger, _
                                Structures.VoidValue.VoidInteger, _
                                dr("GrossAmount"), _
                                New DateTime(dr("CreationDate"), DateTimeKind.Utc), _
                                New DateTime(dr("LastModifiedDate"), DateTimeKind.Utc))
                        Else
                            ' Full mapping: every amount, discount, promotion and tax column is
                            ' read from the row in the order the Order constructor expects. Any of
                            ' these columns holding DBNull would fail conversion. That exception
                            ' is not a SqlException, so it would propagate to the caller.
                            OrderRef = New Order( _
                                dr("OrderId"), _
                                dr("ResellerId"), _
                                dr("AccountId"), _
                                dr("FriendlyName"), _
                                dr("Status"), _
                                dr("NetAmount"), _
                                dr("DiscountAmount"), _
                                dr("DiscountPercentage"), _
                                dr("PromotionCode"), _
                                dr("PromotionAmount"), _
                                dr("PromotionPercentage"), _
                                dr("TaxBandName"), _
                                dr("TaxRate"), _
                                dr("TaxAmount"), _
                                dr("GrossAmount"), _
                                New DateTime(dr("CreationDate"), DateTimeKind.Utc), _
                                New DateTime(dr("LastModifiedDate"), DateTimeKind.Utc))
                        End If
                        ' The reader is closed only when a row was read. The Finally block
                        ' disposes it in every case.
                        dr.Close()
                    End If
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrder", "The stored procedure Billing_OrderGet executed successfully.")
                    ' Success is reported whenever the procedure returns 0, even if the reader
                    ' produced no row. In that case OrderRef keeps whatever value the caller
                    ' passed in.
                    result.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_OrderGet")
                End If

            Catch sqlexc As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrder", "The stored procedure Billing_OrderGet failed with the following exceptions...")
                ' A SqlException from Open, the procedure call or a reader call becomes a Failure
                ' with code 3. Each individual SqlError is then logged with its procedure, number
                ' and message.
                result.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_OrderGet")
                For Each sqle As SqlError In sqlexc.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrder", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqle.Procedure, sqle.Number, sqle.Message))
                Next
                ' AdvancedErrors carries the OrderId and the stack trace for diagnostics. The SQL
                ' error messages themselves go only to the log.
                result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve an Order (OrderId: {0}): {1}", OrderId, sqlexc.StackTrace)
            Finally
                ' The reader is disposed before the connection is closed. The Nothing check covers
                ' the case where the exception came before dr was assigned.
                If Not (dr Is Nothing) Then dr.Dispose()
                ' Close and Dispose run only when the connection actually reached the Open state.
                If dbConn.State = ConnectionState.Open Then
                    dbConn.Close()
                    dbConn.Dispose()
                End If
            End Try

            ' Callers must check the returned status. OrderRef is assigned only when the procedure
            ' returned 0 and a row was read.
            Return result

        End Function

        ''' <summary>
        '''         Gets a collection of Orders for a given Id.
        ''' </summary>
        ''' <param name="ResellerId">Passed as Integer, will hold the Id of the Reseller for which the Orders should be loaded.</param>
        ''' <param name="OrdersRef">Passed as reference, will hold the collection of Orders that will be loaded from the database.</param>
        Friend Function GetResellerOrders(ByVal ResellerId As Integer, ByRef OrdersRef As OrderCollection) As Response.Result
            ' Puts ResellerId in the third slot of GetOrders and VoidValue.VoidInteger in the
            ' account and signup slots.
            Return (GetOrders(Structures.VoidValue.VoidInteger, Structures.VoidValue.VoidInteger, ResellerId, OrdersRef))
        End Function

        ''' <summary>
        '''     Gets a collection of Orders for a given Account.
        ''' </summary>
        ''' <param name="AccountId">Passed as Integer, will hold the Id of the Account for which the Orders should be loaded.</param>
        ''' <param name="OrdersRef">Passed as reference, will hold the collection of Orders that will be loaded from the database.</param>
        Friend Function GetAccountOrders(ByVal AccountId As Integer, ByRef OrdersRef As OrderCollection) As Response.Result
            ' Puts AccountId in the first slot of GetOrders, with VoidValue.VoidInteger in the
            ' signup and reseller slots.
            Return (GetOrders(AccountId, Structures.VoidValue.VoidInteger, Structures.VoidValue.VoidInteger, OrdersRef))
        End Function

        ''' <summary>
        '''     Gets a collection of Orders for a given Signup.
        ''' </summary>
        ''' <param name="SignupId">Passed as Integer, will hold the Id of the Signup for which the Orders should be loaded.</param>
        ''' <param name="OrdersRef">Passed as reference, will hold the collection of Orders that will be loaded from the database.</param>
        Friend Function GetSignupOrders(ByVal SignupId As Integer, ByRef OrdersRef As OrderCollection) As Response.Result
            ' Puts SignupId in the second slot of GetOrders, with VoidValue.VoidInteger in the
            ' account and reseller slots.
            Return (GetOrders(Structures.VoidValue.VoidInteger, SignupId, Structures.VoidValue.VoidInteger, OrdersRef))
        End Function

        ''' <summary>
        '''     Gets a collection of Orders for a given SignupId or AccountId.
        ''' </summary>
        ''' <param name="AccountId">Passed as Integer, will hold the Id of the Account for which the Orders should be loaded.</param>
        ''' <param name="SignupId">Passed as Integer, will hold the Id of the Signup for which the Orders should be loaded.</param>
        ''' <param name="OrdersRef">Passed as reference, will hold the collection of Orders that will be loaded from the database.</param>
        ''' <remarks>This method is called from GetSignupOrders and GetAccountOrders and is not intended to be a public facing method.</remarks>
        Private Function GetOrders(ByVal AccountId As Integer, ByVal SignupId As Integer, ByVal ResellerId As Integer, ByRef OrdersRef As OrderCollection) As Response.Result

            ' Same result handling as GetOrder: only a zero return value or a SqlException changes
            ' the result from its constructed state.
            Dim result As Response.Result = New Response.Result()
            ' Reassigned with a freshly constructed Order on every row, so each collection entry
            ' is a separate object.
            Dim OrderObj As Order
            Dim dbConn As SqlConnection = New SqlConnection()
            Dim dr As IDataReader = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrders", "Attempting to retrieve Orders from the database.")

            ' Fetched before the Try, so a failure to get the connection string is not turned into
            ' a Failure result.
            dbConn.ConnectionString = Core.Data.HelmData.GetInstance().GetConnStr()

            Try

                dbConn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrders", _
                    String.Format("Executing stored procedure Billing_OrdersGet with parameters (@AccountId: {0}, @SignupId: {1}).", AccountId, SignupId))

                ' Billing_OrdersGet receives the connection, AccountId and ResellerId and fills dr
                ' with zero or more rows. These rows are walked one at a time below.
                Dim retVal As Integer = BillingDB.Billing_OrdersGet(dbConn, AccountId, ResellerId, dr)

                ' Looks like the stored procedure executed fine, let's take a look at the return value.
                If retVal = 0 Then
                    ' Looks good, let's take a look at the dataset provided
                    While dr.Read()
                        ' Applies the same Status rule as GetOrder. A Status of 0 reads only the
                        ' reduced column set and fills the other numeric slots with
                        ' VoidValue.VoidInteger. Any other status reads every column.
                        If CByte(dr("Status")) = 0 Then
                            OrderObj = New Order( _
                            dr("OrderId"), _
                            dr("ResellerId"), _
                            dr("AccountId"), _
                            dr("FriendlyName"), _
                            dr("Status"), _
                            Structures.VoidValue.VoidInteger, _
                            Structures.VoidValue.VoidInteger, _
                            Structures.VoidValue.VoidInteger, _
                            dr("PromotionCode"), _
                            Structures.VoidValue.VoidInteger, _
                            Structures.VoidValue.VoidInteger, _
                            "!$%NULL%$!", _
                            Structures.VoidValue.VoidInteger, _
                            Structures.VoidValue.VoidInteger, _
                            dr("GrossAmount"), _
                            New DateTime(dr("CreationDate"), DateTimeKind.Utc), _
                            New DateTime(dr("LastModifiedDate"), DateTimeKind.Utc))
                        Else
                            OrderObj = New Order( _
                             dr("OrderId"), _
                             dr("ResellerId"), _
                             dr("AccountId"), _
                             dr("FriendlyName"), _
                             dr("Status"), _
                             dr("NetAmount"), _
                             dr("DiscountAmount"), _
                             dr("DiscountPercentage"), _
                             dr("PromotionCode"), _
                             dr("PromotionAmount"), _
                             dr("PromotionPercentage"), _
                             dr("TaxBandName"), _
                             dr("TaxRate"), _
                             dr("TaxAmount"), _
                             dr("GrossAmount"), _
                             New DateTime(dr("CreationDate"), DateTimeKind.Utc), _
                             New DateTime(dr("LastModifiedDate"), DateTimeKind.Utc))
                        End If
                        ' Each Order is appended to the caller's collection, which is neither
                        ' created nor cleared here. Entries already in the collection stay, and
                        ' the new rows follow them.
                        OrdersRef.Add(OrderObj)
                    End While
                    ' Closed once the loop has consumed the last row. The Finally block still
                    ' disposes it afterwards.
                    dr.Close()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrders", "The stored procedure Billing_OrdersGet executed successfully.")
                    ' An empty result set still reports Success, and OrdersRef is left as the
                    ' caller passed it.
                    result.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=OrdersGet")
                End If
            Catch sqlexc As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrders", "The stored procedure Billing_OrdersGet failed with the following exceptions...")
                ' Any SqlException, including one raised mid-loop, yields Failure with code 3.
                ' Orders already added to OrdersRef before the exception stay in the collection.
                result.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_OrdersGet")

                For Each sqle As SqlError In sqlexc.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOrders", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqle.Procedure, sqle.Number, sqle.Message))
                Next
                ' AdvancedErrors records the AccountId and SignupId passed in, plus the stack
                ' trace. The SQL messages are logged individually above.
                result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Orders (AccountId: {0}, SignupId: {1}): {2}", AccountId, SignupId, sqlexc.StackTrace)
            Finally
                ' Dispose the reader first, then the connection, and only if each was actually set
                ' up.
                If Not (dr Is Nothing) Then dr.Dispose()
                If dbConn.State = ConnectionState.Open Then
                    dbConn.Close()
                    dbConn.Dispose()
                End If
            End Try

            ' The result is Success, Failure, or, after a non-zero return value, the Result as
            ' constructed.
            Return result

        End Function

        ''' <summary>
        ''' Saves a particular Order object to the database.
        ''' </summary>
        ''' <param name="OrderRef">Holds a reference to the Order object to be saved.</param>
        Friend Function Save(ByRef OrderRef As Order) As Response.Result
            ' Save has three outcomes: insert for new Orders, update for changed ones, and no
            ' database work at all for unchanged ones.
            Dim result As Response.Result = New Response.Result()
            Dim dbConn As SqlConnection = New SqlConnection()
            ' This text is built only for the debug log. The stored procedures receive the values
            ' as separate arguments.
            Dim sqlParamList As StringBuilder = New StringBuilder()

            ' Both are handed to the stored procedure wrappers and never assigned in this method.
            ' SurrogateId is what the insert path reports through SetInteger.
            Dim SurrogateId As Integer
            Dim SurrogateVersion As Integer

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save Order data to the database.")

            ' IsNew takes priority: a new Order is always inserted, whatever its IsDirty flag
            ' says. If the Order is neither new nor dirty, no connection is opened and the result
            ' is returned as constructed.
            If OrderRef.IsNew Then
                dbConn.ConnectionString = Core.Data.HelmData.GetInstance().GetConnStr()

                Try
                    sqlParamList.AppendFormat("(@OrderId: {0}, @AccountId: {1}, ", OrderRef.OrderId, OrderRef.AccountId)
                    sqlParamList.AppendFormat("@FriendlyName: {0}))", OrderRef.FriendlyName)
                    sqlParamList.AppendFormat("@CreationDate: {0}, @Status: {1}))", OrderRef.CreationDateUTC.Ticks, OrderRef.Status)
                    sqlParamList.AppendFormat("@PromotionCode: {0}))", OrderRef.PromotionCode)

                    dbConn.Open()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure Billing_OrderAdd with parameters {0}.", sqlParamList.ToString()))
                    ' The insert sends only the reseller, account, name, status, promotion code
                    ' and creation ticks. OrderId and all amount, discount, promotion and tax
                    ' values are not passed to Billing_OrderAdd.
                    Dim retVal As Integer = BillingDB.Billing_OrderAdd(dbConn, OrderRef.ResellerId, OrderRef.AccountId, OrderRef.FriendlyName, OrderRef.Status, OrderRef.PromotionCode, OrderRef.CreationDateUTC.Ticks, SurrogateId, SurrogateVersion)
                    If retVal = 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_OrderAdd executed successfully.")
                        result.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_OrderAdd")
                        ' The flags are cleared only after a zero return value. An Order whose
                        ' insert failed or returned non-zero keeps its flags, so a later Save
                        ' takes the insert path again.
                        OrderRef.IsNew = False
                        OrderRef.IsDirty = False
                        ' Reports the SurrogateId obtained from the insert call. OrderRef.OrderId
                        ' itself is not changed by this method.
                        result.SetInteger(SurrogateId)
                    End If
                Catch sqlexc As SqlException
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_OrderAdd failed with the following exceptions...")
                    result.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_OrderAdd")
                    For Each sqle As SqlError In sqlexc.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqle.Procedure, sqle.Number, sqle.Message))
                    Next
                    ' The insert failure text includes both the exception message and its stack
                    ' trace, unlike GetOrder, which records only the stack trace.
                    result.AdvancedErrors = String.Format("An exception occurred while attempting to add an Order: {0} - {1}", sqlexc.Message, sqlexc.StackTrace)
                Finally
                    If dbConn.State = ConnectionState.Open Then
                        dbConn.Close()
                        dbConn.Dispose()
                    End If
                End Try
            Else
                ' Only an existing Order flagged dirty is written. Otherwise the else branch ends
                ' with no database call.
                If OrderRef.IsDirty Then
                    dbConn.ConnectionString = Core.Data.HelmData.GetInstance().GetConnStr()

                    Try
                        sqlParamList.AppendFormat("(@OrderId: {0}, @AccountId: {1}, ", OrderRef.OrderId, OrderRef.AccountId)
                        sqlParamList.AppendFormat("@FriendlyName: {0}))", OrderRef.FriendlyName)
                        sqlParamList.AppendFormat("@CreationDate: {0}, @Status: {1}))", OrderRef.CreationDateUTC.Ticks, OrderRef.Status)
                        sqlParamList.AppendFormat("@PromotionCode: {0}))", OrderRef.PromotionCode)

                        dbConn.Open()
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                            String.Format("Executing stored procedure SignupUpdate with parameters {0}.", sqlParamList.ToString()))
                        ' Unlike the insert, the update sends the OrderId and every amount, rate
                        ' and tax field, including TaxApplies, plus the creation ticks.
                        ' SurrogateVersion is passed along but not read afterwards.
                        Dim retVal As Integer = BillingDB.Billing_OrderUpdate( _
                            dbConn, _
                            OrderRef.OrderId, _
                            OrderRef.ResellerId, _
                            OrderRef.AccountId, _
                            OrderRef.FriendlyName, _
                            OrderRef.Status, _
                            OrderRef.PromotionCode, _
                            OrderRef.NetAmount, _
                            OrderRef.GrossAmount, _
                            OrderRef.TaxAmount, _
                            OrderRef.DiscountAmount, _
                            OrderRef.DiscountPercentage, _
                            OrderRef.PromotionAmount, _
                            OrderRef.PromotionPercentage, _
                            OrderRef.TaxApplies, _
                            OrderRef.TaxBandName, _
                            OrderRef.TaxRate, _
                            OrderRef.CreationDateUTC.Ticks, _
                            SurrogateVersion)

                        If retVal = 0 Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_OrderUpdate executed successfully.")
                            result.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_OrderUpdate")
                            ' Cleared only on a zero return value, so a failed update leaves the
                            ' Order dirty for the next Save.
                            OrderRef.IsNew = False
                            OrderRef.IsDirty = False
                            ' On update the reported integer is the Order's existing OrderId
                            ' rather than a value from the procedure.
                            result.SetInteger(OrderRef.OrderId)
                        End If
                    Catch sqlexc As SqlException
                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure Billing_OrderUpdate failed with the following exceptions...")
                        result.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_OrderUpdate")
                        For Each sqle As SqlError In sqlexc.Errors
                            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqle.Procedure, sqle.Number, sqle.Message))
                        Next
                        result.AdvancedErrors = String.Format("An exception occurred while attempting to update an Order: {0} - {1}", sqlexc.Message, sqlexc.StackTrace)
                    Finally
                        ' As in the other methods, Close and Dispose run only when Open succeeded.
                        If dbConn.State = ConnectionState.Open Then
                            dbConn.Close()
                            dbConn.Dispose()
                        End If
                    End Try
                End If
            End If
            ' Success after a zero return value, Failure after a SqlException, and otherwise the
            ' Result as constructed.
            Return result
        End Function

        ''' <summary>
        ''' Deletes a specific Order from the database.
        ''' </summary>
        ''' <param name="OrderRef">Holds a reference to the Order object to be deleted.</param>
        Friend Function Delete(ByRef OrderRef As Order) As Response.Result
            Dim result As Response.Result = New Response.Result()
            Dim dbConn As SqlConnection = New SqlConnection()
            ' Passed to Billing_OrderDelete but not read afterwards in this method.
            Dim surrogateVersion As Integer

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete an Order from the database.")
            dbConn.ConnectionString = Core.Data.HelmData.GetInstance().GetConnStr()

            Try
                dbConn.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Executing stored procedure Billing_OrderDelete with parameters (@OrderId: {0}).", OrderRef.OrderId))
                ' Only the OrderId identifies the row to delete. No other field of OrderRef is
                ' sent.
                Dim retVal As Integer = BillingDB.Billing_OrderDelete(dbConn, OrderRef.OrderId, surrogateVersion)
                If retVal = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure Billing_OrderDelete executed successfully.")
                    ' Only a zero return value sets Success. OrderRef's flags and fields are left
                    ' untouched after a successful delete.
                    result.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_OrderDelete")
                End If
            Catch sqlexc As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure Billing_OrderDelete failed with the following exceptions...")
                result.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=Billing_OrderDelete")
                For Each sqle As SqlError In sqlexc.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqle.Procedure, sqle.Number, sqle.Message))
                Next
                ' The delete failure text joins the exception message and stack trace with a
                ' colon.
                result.AdvancedErrors = String.Format("An exception occurred while attempting to delete an Order: {0} : {1}", sqlexc.Message, sqlexc.StackTrace)
            Finally
                ' The connection is released only if it reached the Open state.
                If dbConn.State = ConnectionState.Open Then
                    dbConn.Close()
                    dbConn.Dispose()
                End If
            End Try

            Return result

        End Function

        ''' <summary>
        ''' Creates an Order object.
        ''' </summary>
        ''' <param name="OrderId">Holds the Order's OrderId.</param>
        ''' <param name="AccountId">Holds the Order's AccountId.</param>
        ''' <param name="FriendlyName">Holds the Order's FriendlyName.</param>
        Public Function Create(ByVal OrderId As Integer, ByVal ResellerId As Integer, ByVal AccountId As Integer, ByVal FriendlyName As String, ByVal Status As OrderStatus, _
            ByVal NetAmount As Decimal, ByVal DiscountAmount As Decimal, ByVal DiscountPercentage As Decimal, ByVal PromotionCode As String, ByVal PromotionAmount As Decimal, ByVal PromotionPercentage As Decimal, _
            ByVal TaxBandName As String, ByVal TaxRate As Decimal, ByVal TaxAmount As Decimal, ByVal GrossAmount As Decimal, _
            ByRef OrderRef As Order) As Response.Result
            ' Read once, so the new Order's creation and last-modified dates are identical.
            Dim NowUtc As DateTime
            ' Starts as Nothing. It is set either by the Order's own Save or by the catch block
            ' below.
            Dim result As Response.Result = Nothing
            NowUtc = DateTime.UtcNow
            Try
                ' The constructor call sits inside the Try. Any exception from it or from Save,
                ' not only a SqlException, therefore ends in a Failure result.
                OrderRef = New Order(OrderId, ResellerId, AccountId, FriendlyName, Status, NetAmount, DiscountAmount, DiscountPercentage, PromotionCode, PromotionAmount, PromotionPercentage, TaxBandName, TaxRate, TaxAmount, GrossAmount, NowUtc, NowUtc)
                ' Persistence is delegated to the Order's own Save, and its Result is returned
                ' unchanged. The log lines below only record whether that status was Success.
                result = OrderRef.Save()
                If result.Status = Response.ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Successfully created Order '{0}' for Account '{1}'", OrderId, AccountId))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to create Order '{0}' for Account '{1}'.", OrderId, AccountId))
                End If
            Catch ex As Exception
                ' Unlike the engine's data methods, Create catches every exception type and turns
                ' it into a Failure result.
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("The exception {0} occurred while attempting to create an Order.", ex.Message))
                ' A fresh Result is built because result may still be Nothing if the exception
                ' came before Save returned. It uses code 1 and a different identifier string from
                ' the SQL failure responses.
                result = New Response.Result()
                result.SetResponse(Response.ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                result.AdvancedErrors = String.Format("The following exception occurred while attempting to create an Order: {0}.", ex.StackTrace)
            End Try
            ' The caller receives Save's Result on normal completion, or the Failure built in the
            ' catch block.
            Return result
        End Function

    End Class
End Namespace
