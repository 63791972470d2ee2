' Keeps domain registration debits in a list keyed by debit id and fills it from the database on
' demand. Entry first checks the list through Contains, which turns the id into the string key the
' base HelmObjectList uses. Only on a miss does it ask DomainRegistrationTransactionDebitEngine
' for the debit, and it adds the debit to the list when the fetch succeeds.
Option Explicit On
Option Strict On
Option Infer Off

Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

Namespace Billing
''' -----------------------------------------------------------------------------
''' Project  : SOLTAVIK.Helm.Core
''' Namespace: SOLTAVIK.Helm.Core.Billing
''' Class    : DomainRegistrationTransactionDebitCollection
''' -----------------------------------------------------------------------------
''' <summary>
''' 	Maintains a collection of Domain Registration Transaction Debits.
''' </summary>
''' -----------------------------------------------------------------------------
Public NotInheritable Class DomainRegistrationTransactionDebitCollection
    Inherits SOLTAVIK.Base.HelmObjectList(Of Billing.DomainRegistrationTransactionDebit)

    Private Const ClassName As String = "DomainRegistrationTransactionDebitCollection"

    Friend Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

    Default Public Overloads ReadOnly Property Item(ByVal Index As Int32) As Billing.DomainRegistrationTransactionDebit
        Get
            ' Positional access goes straight to the base list and does not fetch from the
            ' database.
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' A hit is found by DebitId alone; DomainRegistrationId is used only on a miss, as an extra
    ''' argument to the engine fetch.
    ''' </summary>
    Friend Overloads ReadOnly Property Entry(ByVal DebitId As Int32, ByVal DomainRegistrationId As Int32) As Billing.DomainRegistrationTransactionDebit
        Get
            Dim DomainRegistrationTransactionDebit As Billing.DomainRegistrationTransactionDebit = Nothing
            Dim Result As Result = Nothing

            Try
                If Not Contains(DebitId, DomainRegistrationTransactionDebit) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", _
                       String.Format("Domain Registration Transaction Debit Id {0} is not in the collection. Attempting to retrieve the Domain Registration Transaction Debit from the database.", DebitId))

                    Result = DomainRegistrationTransactionDebitEngine.GetInstance.GetTransactionDebit(DebitId, DomainRegistrationId, _
                       DomainRegistrationTransactionDebit)

                    ' Only a successful fetch that returns an object is added, so the next Entry
                    ' call for the same id is served from the list.
                    If Result.Status = ResponseStatus.Success AndAlso Not DomainRegistrationTransactionDebit Is Nothing Then
                        Add(DomainRegistrationTransactionDebit)
                    End If
                End If

            Catch ex As Exception
                ' The exception is logged and not rethrown, and the property then returns whatever
                ' the variable holds, which may be Nothing.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Domain Registration Transaction Debit {1} from the collection.", ex.Message, DebitId))
            End Try

            Return DomainRegistrationTransactionDebit
        End Get
    End Property

    Friend Overloads Function Contains(ByVal DebitId As Int32, ByRef DomainRegistrationTransactionDebitRef As Billing.DomainRegistrationTransactionDebit) As Boolean
        ' The debit id becomes text, for example 42 becomes "42", to match the base list's key
        ' form, and the found item comes back through the ByRef argument.
        Return MyBase.Contains(DebitId.ToString, DomainRegistrationTransactionDebitRef)
    End Function
End Class
End Namespace
