Namespace Billing
    ''' <summary>
    ''' A plan purchase line on an invoice. Completing it can create a hosting package, an optional
    ''' domain and a recurring charge for the invoice's account. Every setter marks the object dirty
    ''' only when the value actually changes, so assigning the current value does not force a save.
    ''' </summary>
    Public Class PlanTransactionDebit
        Inherits TransactionDebit

#Region " Class Constants "

        Private Const ClassName As String = "PlanTransactionDebit"

#End Region

#Region " Member Variables "

        Private _planId As Integer
        Private _packageId As Integer
        Private _domainName As String
        Private _OnlineServiceTypeCode As Integer
        Private _recurrence As Integer
        Private _recurrenceType As Core.Enumerators.CostIntervalTypeEnum
        Private _recurringFee As Decimal
        Private _recurringTransactionId As Integer

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Creates a new instance of the PlanTransactionDebit object.
        ''' </summary>
        ''' <param name="DebitId">The unique identifier of the Plan Transaction Debit.</param>
        ''' <param name="InvoiceId">The unique identifier of the Invoice</param>
        ''' <param name="PlanId">The unique identifier of the Plan.</param>
        ''' <param name="PackageId">The unique identifier of the Package.</param>
        ''' <param name="DomainName">The name of the Domain.</param>
        ''' <param name="OnlineServiceTypeCode">The Type Code of the OnlineService</param>
        ''' <param name="Recurrence">The number of intervals between each occurence.</param>
        ''' <param name="RecurrenceType">The recurrence type of the Plan.</param>
        ''' <param name="RecurringFee">The Recurring Fee.</param>
        ''' <param name="RecurringTransactionId">The Recurring Transaction Id.</param>
        ''' <param name="Description">The description of the Plan Transaction Debit.</param>
        ''' <param name="Status">The status of the Plan Transaction Debit.</param>
        ''' <param name="NetAmount">The Net amount of the Plan Transaction Debit.</param>
        ''' <param name="TaxAmount">The tax amount for the Plan Transaction Debit.</param>
        ''' <param name="DiscountAmount">The Discount amount for the Plan Transaction Debit.</param>
        ''' <param name="GrossAmount">The Gross amount for the Plan Transaction Debit.</param>
        ''' <param name="TaxPercentage">The tax percentage for the Plan Transaction Debit.</param>
        ''' <param name="DiscountPercentage">The discount percentage for the Plan Transaction Debit.</param>
        ''' <param name="PromotionCode">The promotion code applied to the Plan Transaction Debit.</param>
        ''' <param name="AccountId">The unique identifier of the Account associated to the Plan Transaction Debit.</param>
        ''' <param name="Quantity">The units purchased in the Plan Transaction Debit.</param>
        ''' <param name="CostId">The unique identifier of the Cost associated to the Transaction Debit.</param>
        ''' <param name="CreationDate">The date the Plan Transaction Debit was created.</param>
        ''' <param name="LastModifiedDate">The date the Plan Transaction Debit was last modified.</param>
        ''' <remarks>This ctor is internal so only this assembly can create the PlanTransactionDebit object.</remarks>
        Friend Sub New( _
            ByVal DebitId As Integer, _
            ByVal InvoiceId As Integer, _
            ByVal PlanId As Integer, _
            ByVal PackageId As Integer, _
            ByVal DomainName As String, _
            ByVal OnlineServiceTypeCode As Integer, _
            ByVal Recurrence As Integer, _
            ByVal RecurrenceType As Core.Enumerators.CostIntervalTypeEnum, _
            ByVal RecurringFee As Decimal, _
            ByVal RecurringTransactionId As Integer, _
            ByVal Description As String, _
            ByVal Status As Enumerators.TransactionDebitStatusEnum, _
            ByVal NetAmount As Decimal, _
            ByVal TaxAmount As Decimal, _
            ByVal DiscountAmount As Decimal, _
            ByVal GrossAmount As Decimal, _
            ByVal TaxPercentage As Decimal, _
            ByVal DiscountPercentage As Decimal, _
            ByVal PromotionCode As String, _
            ByVal AccountId As Integer, _
            ByVal Quantity As Integer, _
            ByVal CostId As Integer, _
            ByVal CreationDate As Date, _
            ByVal LastModifiedDate As Date)
            MyBase.New(DebitId, InvoiceId, Description, Status, NetAmount, TaxAmount, DiscountAmount, GrossAmount, TaxPercentage, DiscountPercentage, PromotionCode, AccountId, Quantity, CostId, CreationDate, LastModifiedDate)

            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

            Me._planId = PlanId
            Me._packageId = PackageId
            Me._domainName = DomainName
            Me._OnlineServiceTypeCode = OnlineServiceTypeCode
            Me._recurrence = Recurrence
            Me._recurrenceType = RecurrenceType
            Me._recurringFee = RecurringFee
            Me._recurringTransactionId = RecurringTransactionId

        End Sub

#End Region

#Region " SOLTAVIK.Helm.Core.PlanTransactionDebit Properties "

        ''' <summary>
        ''' Gets or sets the  unique identifier of the Plan.
        ''' </summary>
        ''' <value>An <see cref="System.Int32">Integer</see> representing the PlanId.</value>
        Public Property PlanId() As Integer
            Get
                Return Me._planId
            End Get
            Set(ByVal Value As Integer)

                If Not (Me._planId = Value) Then
                    Me._planId = Value
                    Me.IsDirty = True
                End If

            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the unique identifier of the Package.
        ''' </summary>
        ''' <value>An <see cref="System.Int32">Integer</see> representing the PackageId.</value>
        Public Property PackageId() As Integer
            Get
                Return Me._packageId
            End Get
            Set(ByVal Value As Integer)

                If Not (Me._packageId = Value) Then
                    Me._packageId = Value
                    Me.IsDirty = True
                End If

            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the name of the domain.
        ''' </summary>
        ''' <value>A <see cref="System.String">String</see> representing the name of the domain.</value>
        Public Property DomainName() As String
            Get
                Return Me._domainName
            End Get
            Set(ByVal Value As String)

                ' VB string equality treats Nothing and "" as equal, so switching between them
                ' does not mark the debit dirty.
                If Not (Me._domainName = Value) Then
                    Me._domainName = Value
                    Me.IsDirty = True
                End If

            End Set
        End Property

        ''' <summary>
        ''' Get or sets the Online Service Type Code.
        ''' </summary>
        ''' <value>An <see cref="System.Int32">Integer Code </see></value>
        Public Property OnlineServiceTypeCode() As Integer
            Get
                Return Me._OnlineServiceTypeCode
            End Get
            Set(ByVal Value As Integer)

                If Not (Me._OnlineServiceTypeCode = Value) Then
                    Me._OnlineServiceTypeCode = Value
                    Me.IsDirty = True
                End If

            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the numbers of intervals between occurrences.
        ''' </summary>
        ''' <value>An <see cref="System.Int32">Integer</see> representing the number of intervals between occurrences.</value>
        Public Property Recurrence() As Integer
            Get
                Return Me._recurrence
            End Get
            Set(ByVal Value As Integer)

                If Not (Me._recurrence = Value) Then
                    Me._recurrence = Value
                    Me.IsDirty = True
                End If

            End Set
        End Property

        ''' <summary>
        ''' get or sets the recurrence type of the Plan.
        ''' </summary>
        ''' <value>A <see cref="SOLTAVIK.Helm.Core.Enumerators.CostIntervalTypeEnum">CostIntervalTypeEnum</see> representing the recurrence type of the Plan.</value>
        Public Property RecurrenceType() As Core.Enumerators.CostIntervalTypeEnum
            Get
                Return Me._recurrenceType
            End Get
            Set(ByVal Value As Core.Enumerators.CostIntervalTypeEnum)

                If Not (Me._recurrenceType = Value) Then
                    Me._recurrenceType = Value
                    Me.IsDirty = True
                End If

            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Recurring Fee.
        ''' </summary>
        ''' <value>A <see cref="System.Decimal">Decimal</see> representing the amount of the Recurring Fee.</value>
        Public Property RecurringFee() As Decimal
            Get
                Return Me._recurringFee
            End Get
            Set(ByVal Value As Decimal)

                If Not (Me._recurringFee = Value) Then
                    Me._recurringFee = Value
                    Me.IsDirty = True
                End If

            End Set
        End Property

        ''' <summary>
        ''' Gets or sets  the Recurring Transaction Id.
        ''' </summary>
        ''' <value>An <see cref="System.Int32">Integer </see>representing the Id of the Recurring Transaction.</value>
        Public Property RecurringTransactionId() As Integer
            Get
                Return Me._recurringTransactionId
            End Get
            Set(ByVal Value As Integer)

                If Not (Me._recurringTransactionId = Value) Then
                    Me._recurringTransactionId = Value
                    Me.IsDirty = True
                End If

            End Set
        End Property

#End Region

#Region " SOLTAVIK.Helm.Core.PlanTransactionDebit Methods "

        ''' <summary>
        ''' Provisions the Plan Transaction Debit.
        ''' </summary>
        ''' <returns>The Result object.</returns>
        Friend Overrides Function Complete() As Response.Result

            Dim [set] As New Response.Result
            Dim plan As Plan = Nothing
            Dim package As Package = Nothing
            Dim account As Account = Me.ParentInvoice.ParentAccount
            Dim parentAccount As Account = account.Parent

            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Complete", String.Format("Attempting to Set PlanTransactionDebitId {0} To Complete.", Me.DebitId))

            ' The invoice's account must have a parent account. Without one, nothing is
            ' provisioned and failure code 1 is returned.
            If Not parentAccount Is Nothing Then

                ' Only this exact value takes the provisioning path. For any other value the base
                ' completion runs, and its result is returned.
                If Me.RecurringTransactionId = Structures.VoidValue.VoidInteger Then

                    ' The plan has to be one of the account's available plans. A plan that exists
                    ' but is not offered to this account fails with code 2.
                    plan = account.AvailablePlans.Entry(Me.PlanId)

                    If Not plan Is Nothing Then

                        ' package starts as Nothing and only this call assigns it, so it is read
                        ' only after CreatePackage reports success. If package creation fails, the
                        ' base debit is not completed.
                        [set] = plan.CreatePackage(account, Me.Description, package)

                        If ([set].Status = Response.ResponseStatus.Success) Then

                            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Complete", String.Format("Succesfully Created PackageId {0}.", [set].GetInteger))

                            ' PackageId is set before the base completion, so the completed debit
                            ' refers to the package just created.
                            Me.PackageId = package.PackageId

                            ' From here on the result reflects the base completion. When a
                            ' recurrence applies, it is replaced again by the result of adding the
                            ' recurring charge.
                            [set] = MyBase.Complete()

                            ' An empty name or this exact literal skips domain creation.
                            If Not String.IsNullOrEmpty(Me.DomainName) AndAlso Me.DomainName <> "!$%NULL%$!" Then

                                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Complete", String.Format("Create Domain {0}.", Me.DomainName))

                                ' A failed domain is only logged. It does not change the result,
                                ' so the purchase still reports success without the domain.
                                Dim domainSet As Response.Result = package.CreateDomain(Me.DomainName, Nothing)

                                If (domainSet.Status = Response.ResponseStatus.Success) Then
                                    Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Complete", String.Format("Succesfully Created Domain {0}.", Me.DomainName))
                                Else
                                    Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Complete", String.Format("Failed Creating Domain {0}.", Me.DomainName))
                                End If
                            End If

                            ' A plan bought with no interval gets no recurring charge.
                            If Me.RecurrenceType <> Core.Enumerators.CostIntervalTypeEnum.None Then

                                ' CostId is resolved against the plan's own cost list, not the
                                ' account's.
                                Dim cost As PlanCost = plan.Billing.PlanCosts.Entry(Me.CostId)

                                ' The cost interval enum is cast to the recurring interval enum by
                                ' its numeric value, so both enums must keep matching values. The
                                ' single-argument Date constructor reads the next-recurrence value
                                ' as ticks. The first charge is one unit, due one interval after
                                ' the current UTC time.
                                [set] = account.Billing.AddPlanRecurringTransaction(Me.Description, Me.PromotionCode, 1, New Date(RecurringTransaction.GetNextRecurrence(Date.UtcNow, Me.Recurrence, CType(Me.RecurrenceType, Core.Enumerators.RecurringTransactionIntervalEnum))), cost, package)

                            End If

                        End If

                    Else
                        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Complete", String.Format("Failed Locating Plan Id {0}.", Me.PlanId))
                        [set].SetResponse(Response.ResponseStatus.Failure, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceError")
                    End If
                Else
                    [set] = MyBase.Complete()
                End If
            Else
                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Complete", String.Format("Failed Locating Invoice Parent Account For Debit {0} To Complete.", Me.DebitId))
                [set].SetResponse(Response.ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingInvoiceError")
            End If

            ' Whichever step ran last decides this log line and the returned status.
            If ([set].Status = Response.ResponseStatus.Success) Then
                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Complete", String.Format("Succesfully Set Plan Transaction Debit Id {0} To Complete.", Me.DebitId))
            Else
                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Complete", String.Format("Failed setting Plan Transaction Debit Id {0} To Complete.", Me.DebitId))
            End If

            Return [set]

        End Function

        ''' <summary>
        ''' Saves this instance of the PlanTransactionDebit Object.
        ''' </summary>
        ''' <returns>The Result object.</returns>
        Public Overrides Function Save() As Response.Result

            Dim [set] As Response.Result = Nothing
            Dim dataSet As Response.Result = Nothing

            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to Save Plan Transaction Debit Id {0}.", Me.DebitId))

            [set] = MyBase.Save()

            If [set].Status = Response.ResponseStatus.Success Then

                If Me.IsDirty OrElse Me.IsNew Then

                    Try

                        ' The timestamp is set before the data-layer save so that the stored row
                        ' carries it.
                        Me.LastModifiedDateUTC = Date.UtcNow

                        dataSet = PlanTransactionDebitEngine.GetInstance.Save(Me)

                        ' A data-layer failure is returned as code 2, with the data-layer result
                        ' attached as a child.
                        If dataSet.Status = Response.ResponseStatus.Success Then

                            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Plan Transaction Debit Id {0} for Invoice Id {1}.", Me.DebitId, Me.InvoiceId))
                            [set].SetResponse(Response.ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionSuccess")

                        Else

                            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Plan Transaction Debit Id {0} for Invoice Id {1}.", Me.DebitId, Me.InvoiceId))
                            [set].SetResponse(Response.ResponseStatus.Failure, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionError")
                            [set].AppendChild(dataSet)

                        End If

                    Catch ex As Exception
                        ' Exceptions are not rethrown. The caller gets failure code 1, and the
                        ' stack trace is in AdvancedErrors.
                        Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Plan Transaction Debit.", ex.Message))
                        [set].SetResponse(Response.ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                        [set].AdvancedErrors = String.Format("The following exception occurred while attempting to save the Plan Transaction Debit: {0}.", ex.StackTrace)
                    End Try
                Else
                    Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Plan Transation Debit Id {0}. A save is not required.", Me.DebitId))
                    ' An unchanged debit counts as a successful save, with code 3, and no database
                    ' call is made.
                    [set].SetResponse(Response.ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                End If
            End If

            Return [set]

        End Function

        ''' <summary>
        ''' Deletes this instance of the PlanTransactionDebit Object.
        ''' </summary>
        ''' <returns>The Result object.</returns>
        Public Overrides Function Delete() As Response.Result

            Dim [set] As Response.Result = Nothing
            Dim dataSet As Response.Result = Nothing

            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Plan Transaction Debit (Debit Id: {0}, Plan Id: {1}) .", Me.DebitId, Me._planId))

            [set] = MyBase.Delete()

            If [set].Status = Response.ResponseStatus.Success Then

                dataSet = PlanTransactionDebitEngine.GetInstance.Delete(Me)

                If dataSet.Status = Response.ResponseStatus.Success Then

                    Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Plan Transaction Debit (Debit Id: {0} Plan Id: {1}).", Me.DebitId, Me._planId))
                    [set].SetResponse(Response.ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingPlanTransactionSuccess")

                    ' The object is flagged deleted only after the data layer confirms the delete.
                    ' After a failure it keeps its current state.
                    Me.IsDeleted = True

                Else

                    Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Plan Transaction Debit (Debit Id: {0}, Plan Id: {1}).", Me.DebitId, Me._planId))
                    [set].SetResponse(Response.ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingPlanTransactionError")
                    [set].AppendChild(dataSet)

                End If

            End If

            Return [set]

        End Function

#End Region

    End Class

End Namespace
