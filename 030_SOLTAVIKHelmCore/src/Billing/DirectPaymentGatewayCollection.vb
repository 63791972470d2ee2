' Keeps DirectPaymentGateway objects in a list keyed by each gateway's Key, which is the id as
' text, so every id lookup converts the integer with ToString. Create asks
' DirectPaymentGatewayEngine for a new gateway and adds it only on success, while Delete and Entry
' work only on gateways already in the list. EnabledCount reloads each enabled gateway's
' properties to count the credit card types switched on.
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Base
Imports System

Namespace Billing

    ''' <summary>
    ''' Represents a collection of DirectPaymentGateway objects.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class DirectPaymentGatewayCollection
        Inherits HelmObjectList(Of DirectPaymentGateway)

        Private Const CLASS_NAME As String = "DirectPaymentGatewayCollection"

        Public Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
        End Sub

        Public Overloads Default ReadOnly Property Item(ByVal Index As Integer) As DirectPaymentGateway
            Get
                Return MyBase.Item(Index)
            End Get
        End Property

        ''' <summary>
        ''' Exceptions are logged and not rethrown, so a failed lookup gives the caller Nothing
        ''' rather than an error.
        ''' </summary>
        Friend ReadOnly Property Entry(ByVal DirectPaymentGatewayId As Integer) As DirectPaymentGateway
            Get
                Dim directPaymentGateway As DirectPaymentGateway = Nothing

                Try
                    If Not Contains(DirectPaymentGatewayId, directPaymentGateway) Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("DirectPaymentGateway '{0}' is not in the collection. Attempting to retrieve the DirectPaymentGateway from the database.", DirectPaymentGatewayId))
                        If Not directPaymentGateway Is Nothing Then
                            Me.Add(directPaymentGateway)
                        End If
                    End If
                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("The exception '{0}' occurred while attempting to retrieve the DirectPaymentGateway '{1}' from the collection.", ex.Message, DirectPaymentGatewayId))
                End Try

                Return directPaymentGateway
            End Get
        End Property

        Public Function Create(ByVal AccountID As Integer, ByVal DisplayName As String, ByVal GatewayGuid As String, ByVal Enabled As Boolean, ByRef DirectPaymentGatewayRef As DirectPaymentGateway) As Result
            ' Passing -1 as the id gives an object that reports IsNew, so its first Save stores it
            ' and receives a real id.
            Dim result As Result = DirectPaymentGatewayEngine.GetInstance().Create( _
                AccountID, -1, DisplayName, GatewayGuid, Enabled, DirectPaymentGatewayRef)

            If result.Status = ResponseStatus.Success Then
                ' Added only on Success; on failure the list is unchanged.
                Me.Add(DirectPaymentGatewayRef)
            End If

            Return result
        End Function

        Public Function Delete(ByVal DirectPaymentGatewayId As Integer) As Result
            Dim result As Result = Nothing

            Dim directPaymentGateway As DirectPaymentGateway = Nothing
            If Contains(DirectPaymentGatewayId, directPaymentGateway) Then
                result = directPaymentGateway.Delete()
            Else
                ' An id not in the list yields an Error result with no response code or message,
                ' and nothing is deleted.
                result = New Result
                result.Status = ResponseStatus.Error
            End If

            Return result
        End Function

        Public Function EnabledCount() As Integer
            Dim rtnval As Integer

            For Each pgw As DirectPaymentGateway In Me
                If pgw.Enabled Then
                    For Each gatewayProperty As DirectPaymentGatewayProperty In pgw.GatewayProperties
                        ' Names must be longer than the 14-character prefix, so a property named
                        ' just CreditCardType is skipped; for example, CreditCardTypeVisa with
                        ' value "True" on an enabled gateway adds 1, while the value "true" or a
                        ' disabled gateway adds 0.
                        If gatewayProperty.PropertyName.Length > 14 Then
                            If gatewayProperty.PropertyName.Substring(0, 14) = "CreditCardType" And _
                            gatewayProperty.Value = "True" Then
                                rtnval += 1
                            End If

                        End If
                    Next
                End If
            Next

            Return rtnval
        End Function

        Public Overloads Function Contains(ByVal DirectPaymentGatewayId As Integer, ByRef DirectPaymentGatewayRef As DirectPaymentGateway) As Boolean
            Return MyBase.Contains(DirectPaymentGatewayId.ToString, DirectPaymentGatewayRef)
        End Function

        Public Overloads Function Contains(ByRef DirectPaymentGatewayRef As DirectPaymentGateway) As Boolean
            ' Matches by Key, so a different object carrying the same id is also reported as
            ' contained.
            Return MyBase.Contains(DirectPaymentGatewayRef.Key)
        End Function

        Friend Overloads Function Contains(ByVal DirectPaymentGatewayId As Integer) As Boolean
            Return MyBase.Contains(DirectPaymentGatewayId.ToString)
        End Function
    End Class
End Namespace
