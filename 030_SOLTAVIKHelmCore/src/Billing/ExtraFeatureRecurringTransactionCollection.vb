' Holds extra feature recurring transactions in a base list whose Contains takes a string key, and
' adds lookup by numeric recurring transaction id. Entry checks the list through Contains, which
' converts the id to its string form. On a miss, Entry fetches the transaction from the engine and
' adds it, so later reads of the same id are served from the list without another engine call.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics

Namespace Billing

    ''' <summary>
    ''' Encapsulates a collection of Extra Feature Recurring Transaction objects.
    ''' </summary>
    Public NotInheritable Class ExtraFeatureRecurringTransactionCollection
        Inherits SOLTAVIK.Base.HelmObjectList(Of SOLTAVIK.Helm.Core.Billing.ExtraFeatureRecurringTransaction)

#Region " Class Member Declarations "
        ''' <summary>
        ''' Source name passed to the Log calls in this class.
        ''' </summary>
        Private Const ClassName As String = "ExtraFeatureRecurringTransactionCollection"
#End Region

#Region " Default Property "
        ''' <summary>
        ''' Retrieves an Extra Feature Recurring Transaction object based upon the collection position.
        ''' </summary>
        ''' <param name="Index">The position in the collection to retrieve the object from.</param>
        Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As SOLTAVIK.Helm.Core.Billing.ExtraFeatureRecurringTransaction
            Get
                ' Positional access to the base list, typed as the extra feature transaction.
                Return MyBase.Item(Index)
            End Get
        End Property
#End Region

#Region " Public Methods "
        Friend Overloads ReadOnly Property Entry(ByVal RecurringTransactionId As Integer) As SOLTAVIK.Helm.Core.Billing.ExtraFeatureRecurringTransaction
            Get
                ' Returned as is; it stays Nothing when the id is neither in the list nor found by
                ' the engine.
                Dim oExtraFeatureRecurringTransaction As SOLTAVIK.Helm.Core.Billing.ExtraFeatureRecurringTransaction = Nothing
                Dim oResult As SOLTAVIK.Helm.Response.Result = Nothing
                Try
                    If Not Me.Contains(RecurringTransactionId, oExtraFeatureRecurringTransaction) Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Extra Feature Recurring Transaction Id {0} is not in the collection. Attempting to retrieve the Extra Feature Recurring Transaction from the database.", RecurringTransactionId))
                        oResult = SOLTAVIK.Helm.Core.Billing.ExtraFeatureRecurringTransactionEngine.GetRecurringTransaction(RecurringTransactionId, oExtraFeatureRecurringTransaction)
                        ' Only a successful, non-null result is added. If the engine reports a
                        ' failure, whatever it put into the reference is still returned but not
                        ' cached.
                        If oResult.Status = Response.ResponseStatus.Success AndAlso Not oExtraFeatureRecurringTransaction Is Nothing Then
                            'All info retrieved successfully so add to collection
                            Me.Add(oExtraFeatureRecurringTransaction)
                        End If
                    End If
                Catch ex As Exception
                    ' Errors are logged and swallowed, so the caller receives the reference as it
                    ' stood when the failure happened, possibly Nothing.
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Extra Feature Recurring Transaction Id {1} from the collection.", ex.Message, RecurringTransactionId))
                End Try
                Return oExtraFeatureRecurringTransaction
            End Get
        End Property

        Friend Overloads Function Contains(ByVal RecurringTransactionId As Integer, ByRef ExtraFeatureRecurringTransactionRef As SOLTAVIK.Helm.Core.Billing.ExtraFeatureRecurringTransaction) As Boolean
            ' The id is matched by its ToString text, so it finds an item only if the base list
            ' keys items by that same text.
            Contains = MyBase.Contains(RecurringTransactionId.ToString, ExtraFeatureRecurringTransactionRef)
        End Function
#End Region

#Region " Constructor "
        ''' <summary>
        ''' Being Friend, only this assembly creates collections; items arrive through Add, as Entry
        ''' does after an engine fetch.
        ''' </summary>
        Friend Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub
#End Region

    End Class


End Namespace
