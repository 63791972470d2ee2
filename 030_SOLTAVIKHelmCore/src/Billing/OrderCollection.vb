' Holds orders keyed by the string form of their id and acts as a load-on-demand cache. Entry
' returns an order already held, or loads one through OrderEngine and adds it, so each id is held
' once. The integer Contains overloads turn ids into keys for the base list, and Delete acts only
' on orders already held.
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Base

Namespace Billing

    Public Class OrderCollection
        Inherits Base.HelmObjectList(Of Order)

        Private Const CLASS_NAME As String = "OrderCollection"

        Public Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
        End Sub

        Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As Order
            Get
                Return MyBase.Item(Index)
            End Get
        End Property

        '================================================================================
        ' Creates a New Instance of order if
        ' not already existing in the Collection
        ' Guaranteeing uniqueness
        '================================================================================
        Friend Overloads ReadOnly Property Entry(ByVal OrderId As Integer) As Order
            Get
                Dim i_order As Order = Nothing

                ' Any failure is logged and not rethrown, so the caller gets whatever had been
                ' found by then, possibly Nothing.
                Try
                    'Attempt to retrieve from the collection first
                    If Not Contains(OrderId, i_order) Then
                        'Doesn't exist. Call the DAL for the details

                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("Order '{0}' is not in the collection. Attempting to retrieve the Order from the database.", OrderId))

                        Billing.OrderEngine.GetInstance.GetOrder(OrderId, i_order)

                        ' An id the engine cannot find is not added, so a later Entry call queries
                        ' it again.
                        If Not i_order Is Nothing Then
                            Add(i_order)
                        End If

                    End If
                Catch e As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("The exception '{0}' occurred while attempting to retrieve the Order '{1}' from the collection.", e.Message, OrderId))
                End Try

                Return i_order
            End Get
        End Property

        Friend Overloads Function Contains(ByVal OrderId As Integer, ByRef OrderRef As Order) As Boolean
            ' Keys are the id's string form; when found, OrderRef receives the held order.
            Return MyBase.Contains(OrderId.ToString, OrderRef)
        End Function

        Public Overloads Function Contains(ByRef OrderRef As Order) As Boolean
            ' Matches by the order's Key rather than by reference.
            Return MyBase.Contains(OrderRef.Key)
        End Function

        Friend Overloads Function Contains(ByVal OrderId As Integer) As Boolean
            Return MyBase.Contains(OrderId.ToString)
        End Function

        Public Overloads Function Delete(ByVal OrderId As Integer) As Result
            Dim i_res As Result = Nothing
            Dim objOrder As Order = Nothing

            ' An order that is not held yields a new Result marked Failure, and nothing is loaded
            ' or deleted.
            If Contains(OrderId, objOrder) Then
                i_res = objOrder.Delete
            Else
                i_res = New Result
                i_res.Status = ResponseStatus.Failure
            End If

            Return i_res
        End Function

    End Class
End Namespace
