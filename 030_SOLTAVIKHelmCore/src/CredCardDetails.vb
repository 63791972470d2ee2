''' <summary>
''' Read-only holder of a card-number string and an amount given to the constructor, plus the local
''' time at which the instance was created. Key returns the same constant text for every instance,
''' so it does not distinguish one instance from another.
''' </summary>
Public Class CredCardDetails
    Inherits Base.HelmObjectBase

    Private _obfuscatedNumber As String
    Private _amount As Decimal
    Private _date As Date = Date.Now

    Sub New(ByVal obfuscatedNumber As String, ByVal amount As Decimal)
        _obfuscatedNumber = obfuscatedNumber
        _amount = amount
    End Sub

    Public Overrides ReadOnly Property Key() As String
        Get
            Return "CredCardDetails"
        End Get
    End Property
    Public ReadOnly Property ObfuscatedCardNumber() As String
        Get
            Return _obfuscatedNumber
        End Get
    End Property
    Public ReadOnly Property Amount() As Decimal
        Get
            Return _amount
        End Get
    End Property
    Public ReadOnly Property TheDate() As Date
        Get
            Return _date
        End Get
    End Property

End Class
