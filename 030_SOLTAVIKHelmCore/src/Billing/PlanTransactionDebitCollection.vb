Namespace Billing

    ''' <summary>
    ''' Collection of plan transaction debits. Entries are cached by DebitId and loaded from the
    ''' database the first time they are requested.
    ''' </summary>
    Public NotInheritable Class PlanTransactionDebitCollection
        Inherits Base.HelmObjectList(Of PlanTransactionDebit)

#Region " Class Constants "

        Private Const ClassName As String = "PlanTransactionDebitCollection"

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Creates a new instance of the PlanTransactionDebitCollection object.
        ''' </summary>
        ''' <remarks>This ctor is internal so only this assembly can create the PlanTransactionDebitCollection object.</remarks>
        Friend Sub New()
            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub

#End Region

#Region " Default Properties "

        ''' <summary>
        ''' Provides indexed access to the Collection of Plan Transaction Debits.
        ''' </summary>
        ''' <param name="Index">The ordinal position within the Collection of the Plan Transaction Debit to access.</param>
        ''' <value>A <see cref="SOLTAVIK.Helm.Core.Billing.PlanTransactionDebit">PlanTransactionDebit</see> object.</value>
        Default Public Shadows ReadOnly Property Entry(ByVal Index As Integer) As PlanTransactionDebit
            Get
                ' Positional access reads only what is already cached and never queries the
                ' database.
                Return MyBase.Item(Index)
            End Get
        End Property

        ''' <summary>
        ''' Gets a Plan Transaction Debit from the Collection.
        ''' </summary>
        ''' <value>A <see cref="SOLTAVIK.Helm.Core.Billing.PlanTransactionDebit">PlanTransactionDebit</see> object.</value>
        Friend Default Shadows ReadOnly Property Entry(ByVal DebitId As Integer, ByVal PlanId As Integer) As PlanTransactionDebit
            Get

                Dim planTransactionDebitEntry As PlanTransactionDebit = Nothing
                Dim dataSet As Response.Result = Nothing

                Try

                    If Not Me.Contains(DebitId, planTransactionDebitEntry) Then

                        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Plan Transaction Debit Id {0} is not in the collection. Attempting to retrieve the Plan Transaction Debit from the database.", DebitId))

                        ' A database hit is added to the cache, so the next lookup for this
                        ' DebitId does not query again. A miss is not cached and is queried again
                        ' on every request.
                        dataSet = PlanTransactionDebitEngine.GetInstance.GetTransactionDebit(DebitId, PlanId, planTransactionDebitEntry)

                        If dataSet.Status = Response.ResponseStatus.Success AndAlso Not planTransactionDebitEntry Is Nothing Then
                            MyBase.Add(planTransactionDebitEntry)
                        End If

                    End If

                Catch ex As Exception
                    Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Plan Transaction Debit {1} from the collection.", ex.Message, DebitId))
                End Try

                Return planTransactionDebitEntry

            End Get
        End Property

#End Region

#Region " SOLTAVIK.Helm.Core.Billing.PlanTransactionDebitCollection Methods "

        ''' <summary>
        '''  Checks to see if the Collection contains a specific PlanTransactionDebit.
        ''' </summary>
        ''' <param name="DebitId">The unique identifier for the PlanTransactionDebit to locate.</param>
        ''' <param name="PlanTransactionDebitRef">A reference to the <see cref="SOLTAVIK.Helm.Core.Billing.PlanTransactionDebit">PlanTransactionDebit</see> in the collection.</param>
        ''' <returns>A <see cref="System.Boolean">Boolean</see> indicating if the <see cref="SOLTAVIK.Helm.Core.Billing.PlanTransactionDebit">PlanTransactionDebit</see> is in the collection.</returns>
        Friend Overloads Function Contains(ByVal DebitId As Integer, ByRef PlanTransactionDebitRef As PlanTransactionDebit) As Boolean
            ' Membership is keyed by the DebitId text. Entries have to be stored in the base list
            ' under that same key for lookups to find them.
            Return MyBase.Contains(DebitId.ToString, PlanTransactionDebitRef)
        End Function

#End Region

    End Class

End Namespace
