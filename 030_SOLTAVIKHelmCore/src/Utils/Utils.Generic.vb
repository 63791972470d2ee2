' Exchanges two variables of one type in place through ByRef parameters.
Namespace Utils
    Public Class Generic

        Public Shared Sub Swap(Of T)(ByRef lhs As T, ByRef rhs As T)
            Dim tmp As T

            tmp = lhs
            lhs = rhs
            rhs = tmp
        End Sub

    End Class
End Namespace
