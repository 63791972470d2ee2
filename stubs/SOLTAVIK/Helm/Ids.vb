' Stand-in for Helm's shared ids (SOLTAVIK.Helm.Ids): the values stored procedures return.
Namespace SOLTAVIK.Helm

    Public NotInheritable Class Ids

        Private Sub New()
        End Sub

        ''' <summary>What a stored procedure returns when it succeeds.</summary>
        Public Const SUCCESS As Integer = 0

    End Class

End Namespace
