Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

Namespace Billing

''' <summary>
''' The AccountFormBasedPaymentGatewayPropertyCollection holds the properties associated with a AccountFormBasedPaymentGateway.
''' </summary>
Public Class AccountFormBasedPaymentGatewayPropertyCollection

    Inherits HelmObjectList(Of AccountFormBasedPaymentGatewayProperty)

#Region "Private Members"

    ''' <summary>
    ''' The gateway id is fixed at construction. Entry uses it for database lookups on a miss, and
    ''' Create uses it for new properties.
    ''' </summary>
    Private _accountFormBasedPaymentGatewayId As Integer

    Private Const CLASS_NAME As String = "AccountFormBasedPaymentGatewayPropertyCollection"

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Creates a new instance of the <c>AccountFormBasedPaymentGatewayPropertyCollection</c> class.
    ''' </summary>
    Public Sub New(ByVal AccountFormBasedPaymentGatewayId As Integer)

        _accountFormBasedPaymentGatewayId = AccountFormBasedPaymentGatewayId
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")

    End Sub

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Gets the <c>AccountFormBasedPaymentGatewayProperty</c> at the specified index.
    ''' </summary>
    ''' <param name="Index">The zero-based index of the entry.</param>
    ''' <value>A <c>AccountFormBasedPaymentGatewayProperty</c> object.</value>
    Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As AccountFormBasedPaymentGatewayProperty
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' A <c>AccountFormBasedPaymentGatewayProperty</c> object.
    ''' </summary>
    ''' <value>A <c>AccountFormBasedPaymentGatewayProperty</c> object.</value>
    ''' <remarks>
    ''' This property also populates the collection with a AccountFormBasedPaymentGatewayProperty.
    ''' </remarks>
    Friend ReadOnly Property Entry(ByVal PropertyName As String) As AccountFormBasedPaymentGatewayProperty
        Get
            ' Looks the name up in memory first. On a miss it queries the database and caches what
            ' it finds. Returns Nothing when neither source has the name, and also when an
            ' exception occurs, because exceptions are logged and swallowed here. The Result from
            ' the database lookup is not examined; only whether an object came back.
            Dim returnValue As AccountFormBasedPaymentGatewayProperty = Nothing

            Try
                If (Contains(PropertyName, returnValue) = False) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("AccountFormBasedPaymentGatewayProperty '{0}, {1}' is not in the collection. Attempting to retrieve the AccountFormBasedPaymentGatewayProperty from the database.", _accountFormBasedPaymentGatewayId, PropertyName))
                    AccountFormBasedPaymentGatewayPropertyEngine.GetInstance.GetAccountFormBasedPaymentGatewayProperty(_accountFormBasedPaymentGatewayId, PropertyName, returnValue)

                    ' Only found rows are cached, so a name that is absent is queried again on
                    ' every access.
                    If (returnValue IsNot Nothing) Then
                        Add(returnValue)
                    End If
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("The exception '{0}' occurred while attempting to retrieve the AccountFormBasedPaymentGatewayProperty '{1}, {2}' from the collection.", ex.Message, _accountFormBasedPaymentGatewayId, PropertyName))
            End Try

            Return returnValue
        End Get
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Checks to see if the collection contains a AccountFormBasedPaymentGatewayProperty with the specified key.
    ''' </summary>
    ''' <param name="PropertyName">The key of the property (PropertyName).</param>
    ''' <param name="AccountFormBasedPaymentGatewayPropertyRef">A AccountFormBasedPaymentGatewayProperty object.</param>
    ''' <returns>A <c>Boolean</c> value.</returns>
    Overloads Function Contains(ByVal PropertyName As String, ByRef AccountFormBasedPaymentGatewayPropertyRef As AccountFormBasedPaymentGatewayProperty) As Boolean
        Return MyBase.Contains(PropertyName, AccountFormBasedPaymentGatewayPropertyRef)
    End Function

    Overloads Function Contains(ByRef AccountFormBasedPaymentGatewayPropertyRef As AccountFormBasedPaymentGatewayProperty) As Boolean

        Return MyBase.Contains(AccountFormBasedPaymentGatewayPropertyRef.Key)

    End Function

    ''' <summary>
    ''' Creates a new AccountFormBasedPaymentGatewayProperty.
    ''' </summary>
    ''' <param name="PropertyName">The descriptive label for the value.</param>
    ''' <param name="Value">The value of the key.</param>
    ''' <returns>A <c>Result</c> object.</returns>
    Public Function Create(ByVal PropertyName As String, ByVal Value As String) As Result

        Dim gatewayProperty As AccountFormBasedPaymentGatewayProperty = Nothing
        ' The new property joins this collection only after it has been saved successfully. On
        ' failure the collection is unchanged, and the caller gets the Result to inspect.
        Dim actionResult As Result = AccountFormBasedPaymentGatewayPropertyEngine.GetInstance.Create(_accountFormBasedPaymentGatewayId, PropertyName, Value, gatewayProperty)

        If (actionResult.Status = ResponseStatus.Success) Then
            Add(gatewayProperty)
        End If

        Return actionResult

    End Function

#End Region

End Class

End Namespace
