' Stand-in for Helm's base assembly (SOLTAVIK.Base.Exceptions): thrown where the product's licence refuses.
Namespace SOLTAVIK.Base.Exceptions

    <Serializable()>
    Public Class UnlicensedProductException
        Inherits Exception

        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub

    End Class

End Namespace
