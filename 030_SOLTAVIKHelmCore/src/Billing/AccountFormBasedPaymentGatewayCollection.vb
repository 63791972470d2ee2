' Keeps a list of AccountFormBasedPaymentGateway objects keyed by each item's Key, which is the
' gateway id as text. Lookups by id use the base list's key search. Entry falls back to
' AccountFormBasedPaymentGatewayEngine and keeps what it loads. Create adds a gateway only after
' the engine reports success. Delete acts only on gateways already in the list and hands off to
' the gateway's own Delete.
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

Namespace Billing
    Public Class AccountFormBasedPaymentGatewayCollection
        Inherits SOLTAVIK.Base.HelmObjectList(Of AccountFormBasedPaymentGateway)

        Private Const CLASS_NAME As String = "AccountFormBasedPaymentGatewayCollection"

        Public Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
        End Sub

        ''' <summary>
        ''' Re-exposes the base indexer, typed as AccountFormBasedPaymentGateway; Index is a
        ''' position in the list, not an id.
        ''' </summary>
        Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As AccountFormBasedPaymentGateway
            Get
                Return MyBase.Item(Index)
            End Get
        End Property

        ''' <summary>
        ''' Returns the gateway with this id if it is in the list; otherwise loads it from the
        ''' engine and adds it, so later calls find it there. Exceptions are logged and swallowed,
        ''' so Nothing comes back both for an unknown id and for a failed load.
        ''' </summary>
        Friend ReadOnly Property Entry(ByVal AccountFormBasedPaymentGatewayId As Integer) As AccountFormBasedPaymentGateway
            Get
                Dim returnValue As AccountFormBasedPaymentGateway = Nothing
                Try
                    If Not Contains(AccountFormBasedPaymentGatewayId, returnValue) Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", [String].Format("AccountFormBasedPaymentGateway '{0}' is not in the collection. Attempting to retrieve the AccountFormBasedPaymentGateway from the database.", AccountFormBasedPaymentGatewayId))
                        AccountFormBasedPaymentGatewayEngine.GetInstance().GetAccountFormBasedPaymentGateway(AccountFormBasedPaymentGatewayId, returnValue)
                        If returnValue IsNot Nothing Then
                            Add(returnValue)
                        End If
                    End If
                Catch ex As Exception
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", [String].Format("The exception '{0}' occurred while attempting to retrieve the AccountFormBasedPaymentGateway '{1}' from the collection.", ex.Message, AccountFormBasedPaymentGatewayId))
                End Try
                Return returnValue
            End Get
        End Property

        ''' <summary>
        ''' Matches against DisplayName, not the GatewayName property, and ignores case under the
        ''' invariant culture, so "Card" finds "CARD". The first match wins, and the ByRef argument
        ''' is left as passed in when nothing matches.
        ''' </summary>
        Public Overloads Function Contains(ByVal GatewayName As String, ByRef AccountFormBasedPaymentGatewayRef As AccountFormBasedPaymentGateway) As Boolean
            Dim result As Boolean
            result = False
            For Each Gateway As AccountFormBasedPaymentGateway In Me
                If String.Compare(Gateway.DisplayName, GatewayName, True, Globalization.CultureInfo.InvariantCulture) = 0 Then
                    AccountFormBasedPaymentGatewayRef = Gateway
                    result = True
                    Exit For
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Turns the id into text because items are keyed by Key, which is the id's ToString.
        ''' </summary>
        Public Overloads Function Contains(ByVal AccountFormBasedPaymentGatewayId As Integer, ByRef AccountFormBasedPaymentGatewayRef As AccountFormBasedPaymentGateway) As Boolean
            Return MyBase.Contains(AccountFormBasedPaymentGatewayId.ToString(), AccountFormBasedPaymentGatewayRef)
        End Function

        Public Overloads Function Contains(ByRef AccountFormBasedPaymentGatewayRef As AccountFormBasedPaymentGateway) As Boolean
            ' Passes the object's Key, so the check is made by id text.
            Return MyBase.Contains(AccountFormBasedPaymentGatewayRef.Key)
        End Function

        Public Overloads Function Contains(ByVal AccountFormBasedPaymentGatewayId As Integer) As Boolean
            Return MyBase.Contains(AccountFormBasedPaymentGatewayId.ToString())
        End Function

        ''' <summary>
        ''' Counts items whose Enabled flag is set; an empty list gives 0, because returnValue
        ''' starts at the Integer default.
        ''' </summary>
        Public Function EnabledCount() As Integer
            Dim returnValue As Integer
            For Each formBasedPaymentGateway As AccountFormBasedPaymentGateway In Me
                If formBasedPaymentGateway.Enabled Then
                    returnValue = returnValue + 1
                End If
            Next
            Return returnValue
        End Function

        ''' <summary>
        ''' Passes -1 as the id so the engine builds a new record. The engine fills NewGateway,
        ''' which is added to the list only on Success; otherwise the engine's result is returned
        ''' and the list is left as it was.
        ''' </summary>
        Public Function Create(ByVal AccountID As Integer, ByVal FormBasedPaymentGatewayId As Integer, ByVal DisplayName As String, ByVal Instructions As String, ByVal Enabled As Boolean, ByVal CallbackRequestIP As String, ByVal TestMode As Boolean, ByRef NewGateway As AccountFormBasedPaymentGateway) As Result
            Dim returnValue As Result
            returnValue = AccountFormBasedPaymentGatewayEngine.GetInstance().Create(-1, AccountID, FormBasedPaymentGatewayId, DisplayName, Instructions, Enabled, CallbackRequestIP, TestMode, NewGateway)
            If returnValue.Status = ResponseStatus.Success Then
                Add(NewGateway)
            End If
            Return returnValue
        End Function
        ''' <summary>
        ''' Calls the gateway's own Delete when the id is in the list. An id not in the list gives a
        ''' Failure result with no message, and the engine is not asked to load it.
        ''' </summary>
        Public Overloads Function Delete(ByVal AccountFormBasedPaymentGatewayId As Integer) As Result
            Dim returnValue As Result
            Dim gateway As AccountFormBasedPaymentGateway
            returnValue = Nothing
            gateway = Nothing
            If Contains(AccountFormBasedPaymentGatewayId, gateway) Then
                returnValue = gateway.Delete
            Else
                returnValue = New Result()
                returnValue.Status = ResponseStatus.Failure
            End If
            Return returnValue
        End Function
    End Class
End Namespace
