' Keeps RecurringTransaction objects in a keyed list and loads missing ones on demand. Entry first
' looks for an id among the loaded items through Contains, which matches on the same string form
' that a transaction's Key returns. On a miss, it asks RecurringTransactionEngine for the record
' and adds it, so a later request for the same id is served from the list.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

Namespace Billing

    Public NotInheritable Class RecurringTransactionCollection
        Inherits HelmObjectList(Of RecurringTransaction)

#Region " Declarations "

        Private Const ClassName As String = "RecurringTransactionCollection"

#End Region

#Region " Constructors "

        Public Sub New()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        End Sub

#End Region

#Region " Public Properties "

        Public Default ReadOnly Property Item(ByVal Index As Integer) As RecurringTransaction
            Get
                ' Passes straight to the base list, typed as RecurringTransaction.
                Return MyBase.Item(Index)
            End Get
        End Property

        Public ReadOnly Property Entry(ByVal RecurringTransactionId As Int32) As RecurringTransaction
            Get
                Dim RecurringTransaction As RecurringTransaction = Nothing
                Dim res As Result = Nothing

                Try

                    ' Returns Nothing when the id is neither loaded nor found by the engine, or
                    ' when an exception occurs. Only a successful fetch that returned a
                    ' non-Nothing object is added to the list.
                    If Contains(RecurringTransactionId, RecurringTransaction) = False Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Recurring Transaction Id {0} is not in the collection. Attempting to retrieve the Recurring Transaction from the database.", RecurringTransactionId))
                        res = RecurringTransactionEngine.GetInstance().GetRecurringTransaction(RecurringTransactionId, RecurringTransaction)
                        If res.Status = ResponseStatus.Success AndAlso (Not RecurringTransaction Is Nothing) Then
                            Me.Add(RecurringTransaction)
                        End If
                    End If

                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Recurring Transaction Id {1} from the collection.", ex.Message, RecurringTransactionId))
                End Try

                Return RecurringTransaction
            End Get

        End Property

#End Region

#Region " Internal Methods "


        Friend Shadows Function Contains(ByVal RecurringTransactionId As Int32, ByRef RecurringTransactionRef As RecurringTransaction) As Boolean
            ' Shadows the base lookup to take an integer id and convert it to the text form
            ' RecurringTransaction.Key produces. RecurringTransactionRef is passed through to the
            ' base lookup.
            Return MyBase.Contains(RecurringTransactionId.ToString, RecurringTransactionRef)
        End Function

#End Region

#Region " Return Types "

#End Region

    End Class

End Namespace
