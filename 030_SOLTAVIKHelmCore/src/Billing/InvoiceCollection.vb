Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Namespace Billing
	''' <summary>
	''' Represents a collection of Invoice objects.
	''' </summary>
	''' <remarks>This class implements the List&lt;T&gt; Generics List Object</remarks>
	Public NotInheritable Class InvoiceCollection
		Inherits HelmObjectList(Of Invoice)

#Region " Declarations "
		Private Const ClassName As String = "InvoiceCollection"
#End Region

#Region " Constructors & Destructors "
		''' <summary>
		''' Initializes a new instance of the <see cref="InvoiceCollection" /> class.
		''' </summary>
		''' <remarks></remarks>
		Public Sub New()
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
		End Sub
#End Region

#Region " Methods "
		''' <summary>
		''' Retrieves an Invoice object from the Invoice Data Collection based on the specified Invoice Id.
		''' </summary>
		''' <param name="InvoiceId">The unique identifier(key) of the Invoice.</param>
		''' <value>The Invoice object requested</value>
		Public Shadows ReadOnly Property Entry(ByVal InvoiceId As Integer) As Invoice
			Get
				' Define the Method Name.
				Const MethodName As String = "Entry"

				' Define the Return Value.
				Entry = Nothing

				Dim objResult As Result = Nothing

				' No exception leaves this getter; it is logged and swallowed. Callers must test
				' the result for Nothing instead of catching.
				Try
					' Attempt to retrieve the object from the collection using the Item Reference with the specified ID.
					If Not Contains(InvoiceId, Entry) Then

						' Debug To Log File.
						Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, MethodName, String.Format("Invoice " & "Id {0} is not in the collection. Attempting to retrieve the Invoice from the database.", InvoiceId))

						' Get the Item from the Datastore.
						objResult = InvoiceEngine.GetInstance.GetInvoice(InvoiceId, Entry)

						' Only a successful lookup that returned an invoice is cached. A failed or
						' empty lookup leaves Entry as Nothing, so the next call for the same id
						' goes to the database again.
						If objResult.Status = ResponseStatus.Success AndAlso Not Entry Is Nothing Then

							' Add the Entry back into the Collection.
							Add(Entry)

						End If

					End If
				Catch objException As Exception
					' Log the Exception.
					Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, MethodName, String.Format("The exception {0} occurred while attempting to retrieve the Invoice Id {1} from the collection.", objException.Message, InvoiceId))
				End Try

			End Get
		End Property

		''' <summary>
		''' Creates a new Invoice in the system and in the collection
		''' </summary>
		''' <param name="AccountId">The unique identifier(key) of the account for which the invoice relates</param>
		''' <param name="InvoiceReferenceText">A reference mapping to the invoice number or reference associated with the third-party billing provider</param>
		''' <param name="DueDate">The due date of the invoice</param>
		''' <param name="NetAmount">The total net amount of the invoice content (with no tax and discount)</param>
		''' <param name="TaxAmount">The tax amount to be applied to the invoice (gross - net = tax amount)</param>
		''' <param name="DiscountAmount">The discount amount to be applied to the invoice</param>
		''' <param name="GrossAmount">The total gross amount of the invoice content (with tax and discount)</param>
		''' <param name="DiscountPercentage">The discount percentage to be applied to the invoice</param>
		''' <param name="PromotionCode">The code of the promotion to be applied to the invoice</param>
		''' <param name="PromotionAccountId">The unique identifier(key) of the account which made the referal allowing the promotion to be available for this account</param>
		''' <param name="PromotionAmount">The discount amount applied from the promotion applied to the invoice</param>
		''' <param name="PromotionPercentage">The discount percentage applied from the promotion applied to the invoice</param>
		''' <param name="TaxApplies">A boolean flag indicating if the invoice is subject to taxation</param>
		''' <param name="TaxBandName">The name of the tax zone in which the invoice is subject to taxation</param>
		''' <param name="TaxRate">The tax rate (as a percentage) for the tax zone which is applied to the invoice gross amount</param>
		''' <param name="IsPaid">A boolean flag identifying if the invoice has been paid</param>
		''' <param name="LastPaymentReminderDate">The date of the last payment reminder sent for this invoice</param>
		Public Function Create(ByVal AccountId As Integer, ByVal InvoiceReferenceText As String, ByVal DueDate As Date, ByVal NetAmount As Decimal, ByVal TaxAmount As Decimal, ByVal DiscountAmount As Decimal, ByVal GrossAmount As Decimal, ByVal DiscountPercentage As Decimal, ByVal PromotionCode As String, ByVal PromotionAccountId As Integer, ByVal PromotionAmount As Decimal, ByVal PromotionPercentage As Decimal, ByVal TaxApplies As Boolean, ByVal TaxBandName As String, ByVal TaxRate As Decimal, ByVal IsPaid As Boolean, ByVal LastPaymentReminderDate As Date, ByRef InvoiceRef As Invoice) As Result
			' Only the engine is called and this instance is not changed here, so the new invoice
			' reaches this collection only through a later Entry lookup.
			Return InvoiceEngine.GetInstance.Create(AccountId, InvoiceReferenceText, DueDate, NetAmount, TaxAmount, DiscountAmount, GrossAmount, DiscountPercentage, PromotionCode, PromotionAccountId, PromotionAmount, PromotionPercentage, TaxApplies, TaxBandName, TaxRate, IsPaid, LastPaymentReminderDate, InvoiceRef)
		End Function

		''' <summary>
		''' Determines whether the Collection contains the specified Invoice id.
		''' </summary>
		''' <param name="InvoiceId">The unique identifier of the Invoice.</param>
		''' <param name="InvoiceRef">the reference to the return object.</param>
		''' <returns>
		'''   <c>true</c> if Invoice specified by Id is contained in collection; otherwise, <c>false</c>.
		''' </returns>
		Friend Overloads Function Contains(ByVal InvoiceId As Integer, ByRef InvoiceRef As Invoice) As Boolean
			' The base collection is keyed by text, so the id is passed in string form, for
			' example 42 becomes "42".
			Return MyBase.Contains(InvoiceId.ToString, InvoiceRef)
		End Function
#End Region

#Region " Properties "
		''' <summary>
		''' Returns the Invoice at the specified position in the Collection.
		''' </summary>
		''' <param name="Index">The zero-based position of the Invoice.</param>
		''' <value>The Invoice at the specified position</value>
		Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As Invoice
			Get
				' Casting to List(Of Invoice) reaches the positional indexer. Entry takes an
				' invoice id, so Index here is a zero-based position, not an id. A position out of
				' range throws from List.
				Return DirectCast(Me, List(Of Invoice))(Index)
			End Get
		End Property

		''' <summary>
		''' Returns all unpaid Invoices within the Collection.
		''' </summary>
		''' <value>A reference to an Invoice Collection</value>
		''' <remarks></remarks>
		Public ReadOnly Property Unpaid() As InvoiceCollection
			Get
				Dim objFilter As New HelmCollectionFilter
				' A new collection is built on every read, and it starts empty before Filter fills
				' it.
				Unpaid = New InvoiceCollection

				' The criterion names the Invoice property as text, so renaming IsPaid on Invoice
				' breaks this filter without a compile error. Boolean.FalseString is "False".
				objFilter.Criteria.Add(New HelmCollectionFilterCriteria("IsPaid", FilterOperators.Equals, Boolean.FalseString))

				' The filter reads this collection as currently held. Invoices not yet loaded
				' through Entry are not in the result.
				Me.Filter(objFilter, Unpaid)

			End Get
		End Property
#End Region

	End Class

End Namespace
