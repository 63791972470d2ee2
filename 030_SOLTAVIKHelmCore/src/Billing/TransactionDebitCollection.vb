' Caches TransactionDebit objects, keyed by the debit id as text, and fetches missing ones from
' TransactionDebitEngine when asked. Entry checks the cache through Contains, loads and adds a
' debit on a miss, and returns Nothing when the debit cannot be found or loading throws, logging
' the exception instead of raising it.
Option Explicit On
Option Strict On

#Region " Imports "

Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

#End Region

Namespace Billing
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Contains details of debits.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public NotInheritable Class TransactionDebitCollection
        Inherits SOLTAVIK.Base.HelmObjectList(Of TransactionDebit)

#Region " Private Constants "

        Private Const ClassName As String = "TransactionDebitCollection"

#End Region

#Region " Public Properties "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Returns debit for an given index.
        ''' </summary>
        ''' <param name="Index">An integer specifying the index.</param>
        ''' -----------------------------------------------------------------------------
        Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As Billing.TransactionDebit
            Get
                ' Access by position in the list, not by debit id; use Entry to look a debit up by
                ' id.
                Return MyBase.Item(Index)
            End Get
        End Property
#End Region

#Region " Constructor, Initialisation & Destruction "

        ''' <summary>
        ''' Friend, so collections can only be created inside this assembly.
        ''' </summary>
        Friend Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub

#End Region

#Region " Public Read-Only Properties "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Returns the Transaction Debit  matching the specified Id.
        ''' </summary>
        ''' <param name="DebitId">An integer specifying the Id of the Transaction Debit to be returned.</param>
        ''' -----------------------------------------------------------------------------
        Public Overloads ReadOnly Property Entry(ByVal DebitId As Integer) As Billing.TransactionDebit
            Get
                Dim Result As Response.Result = Nothing
                Dim TransactionDebitRef As TransactionDebit = Nothing
                Try
                    ' On a hit, Contains fills TransactionDebitRef with the cached instance, so
                    ' repeated calls for one id return the same object.
                    If Not Me.Contains(DebitId, TransactionDebitRef) Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format(" Transaction Debit Id {0} is not in the collection. " & _
                            "Attempting to retrieve the  Transaction Debit from the database.", DebitId))
                        Result = TransactionDebitEngine.GetInstance.GetTransactionDebit(DebitId, TransactionDebitRef)
                        ' Only a successful, non-Nothing result is cached; a failed load is not
                        ' remembered, so each later call for that id queries the engine again.
                        If Result.Status = ResponseStatus.Success AndAlso Not TransactionDebitRef Is Nothing Then
                            Me.Add(TransactionDebitRef)
                        End If
                    End If
                Catch ex As Exception
                    ' The exception is logged and swallowed, so the caller only sees whatever
                    ' TransactionDebitRef held when it was thrown.
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the  Transaction Debit {1} from the collection.", ex.Message, DebitId))
                End Try
                Return TransactionDebitRef
            End Get
        End Property

#End Region

#Region " Friend Methods "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Returns true if the collection contains the object or false if it not.
        ''' </summary>
        ''' <param name="DebitId">Transaction Debit Id.</param>
        ''' <param name="TransactionDebitRef">Variable to hold the returned object.</param>
        ''' -----------------------------------------------------------------------------
        Friend Shadows Function Contains(ByVal DebitId As Integer, ByRef TransactionDebitRef As TransactionDebit) As Boolean
            ' Converts the id into the same text TransactionDebit.Key returns; Shadows hides the
            ' base Contains for callers that use this type.
            Return MyBase.Contains(DebitId.ToString, TransactionDebitRef)
        End Function

#End Region

    End Class
End Namespace
