Imports SOLTAVIK.Base

Public NotInheritable Class FakeTransactionDebitCollection
    Inherits HelmObjectList(Of FakeTransactionDebit)

#Region "Properties"
    Default Public ReadOnly Property Item(ByVal Index As Integer) As FakeTransactionDebit
        Get
            ' Indexing is by position and delegates to the base list.
            Return MyBase.Item(Index)
        End Get
    End Property

    Public ReadOnly Property Entry(ByVal DebitId As Integer) As FakeTransactionDebit
        Get
            ' This always returns Nothing, whatever id is passed.
            Return Nothing
        End Get
    End Property

    Friend Overloads Function Contains(ByVal DebitId As Integer, ByRef FakeTransactionDebitRef As FakeTransactionDebit) As Boolean
        ' The id is converted to text, and the check is deferred to the base keyed Contains,
        ' passing the ByRef argument through.
        Return MyBase.Contains(DebitId.ToString, FakeTransactionDebitRef)
    End Function
#End Region

End Class
