Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

Namespace Billing

    ''' <summary>
    ''' Represents a collection of transaction credits.
    ''' </summary>
    ''' <remarks>
    ''' This class is inherited from <see cref="HelmObjectList">HelmObjectList</see>.
    ''' </remarks>
    Public NotInheritable Class TransactionCreditCollection 

		Inherits HelmObjectList(Of TransactionCredit)

		'Class name constant
		Private Const ClassName As String = "TransactionCreditCollection"

		'***************************************************************************
		'Constructor
		'***************************************************************************
		Public Sub New()
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
		End Sub

		'***************************************************************************
		'Routine to return a specific object based on the index value passed.
		'***************************************************************************
		Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) As TransactionCredit
			Get
				' This looks up by position, not by credit id; use Entry to look up by id.
				Return MyBase.Item(Index)
			End Get
		End Property

		'***************************************************************************
		'Routine to return a specific object based on the Transaction Credit Id passed.
		'***************************************************************************
		Public ReadOnly Property Entry(ByVal TransactionCreditId As Integer) As TransactionCredit
			Get

				'Object to return
				Dim TransactionCredit As TransactionCredit = Nothing

				'Result object
				Dim Result As Result = Nothing

				' Exceptions are logged and swallowed here, so this property never throws.
				Try

					'Check to see if the Transaction Credit exists in our collection
					If (Contains(TransactionCreditId, TransactionCredit) = False) Then

						' Only a cache miss reaches the database; a credit loaded with status 0 is
						' added, so later calls for the same id are served from the list.
						Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format(" Transaction Credit Id {0} is not in the collection. Attempting to retrieve the Transaction Credit from the database.", TransactionCreditId))

						'We were not able to find the Transaction Credit in the collection.  Let's try to load it from the database
						Result = Core.Billing.TransactionCreditEngine.GetTransactionCredit(TransactionCreditId, TransactionCredit)

						'Check the result of if the Transaction Credit exists
						If (Result.Status = 0 AndAlso TransactionCredit Is Nothing = False) Then

							'Add the Transaction Credit into our collection
							Me.Add(TransactionCredit)

						End If

					End If

				Catch ex As Exception
					Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Transaction Credit {1} from the collection.", ex.Message, TransactionCreditId))
				End Try


				' Callers must check for Nothing: it comes back when the id is neither cached nor
				' loadable, or when an exception was logged above.
				Return TransactionCredit
			End Get
		End Property

		'***************************************************************************
		'Public Method to determine whether a specific Transaction Credit exists in 
		'the collection.  To return the Transaction Credit you can use the Entry 
		'property or pass the Transaction Credit via the ByRef TransactionCreditRef parameter
		'of this method.
		'***************************************************************************
		Public Overloads Function Contains(ByVal TransactionCreditId As Integer, ByRef TransactionCreditRef As TransactionCredit) As Boolean
			' The base lookup takes a string key, so the id is passed as its text (42 is looked up
			' as "42").
			Return MyBase.Contains(TransactionCreditId.ToString, TransactionCreditRef)
		End Function
	End Class

End Namespace
