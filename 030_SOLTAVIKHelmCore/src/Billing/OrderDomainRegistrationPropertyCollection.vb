Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response


Namespace Billing

    ''' <summary>
    ''' A collection of DomainRegistrationProperty objects.
    ''' </summary>
    Public Class OrderDomainRegistrationPropertyCollection
        Inherits SOLTAVIK.Base.HelmObjectList(Of OrderDomainRegistrationProperty)

#Region "OrderDomainRegistrationPropertyCollection Code"

#Region "Private"

        Private _OrderDomainRegistrationId As Integer

        Const CLASS_NAME As String = "OrderDomainRegistrationPropertyCollection"

        ''' <summary>
        ''' Friend keeps construction inside this assembly. The id fixes the one registration that
        ''' every load and create in this list belongs to.
        ''' </summary>
        Friend Sub New(ByVal OrderDomainRegistrationId As Integer)
            _OrderDomainRegistrationId = OrderDomainRegistrationId
            SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
        End Sub

#End Region

#Region "Public"

        ''' <summary>
        '''  Retrieves the OrderDomainRegistrationProperty at the specified index in the collection.
        ''' </summary>
        ''' <param name="Index">The index of the OrderDomainRegistrationProperty within the collection.</param>
        ''' <value>The OrderDomainRegistrationProperty at the specified index in the collection.</value>
        ''' <returns>The OrderDomainRegistrationProperty at the specified index in the collection.</returns>
        Default Public ReadOnly Property Item(ByVal Index As Integer) As OrderDomainRegistrationProperty
            Get
                Return MyBase.Item(Index)
            End Get
        End Property

        ''' <summary>
        '''  Retrieves the DomainRegistrationPropertyValue with the provided name from the collection.
        ''' </summary>
        Friend ReadOnly Property Entry(ByVal PropertyName As String) As OrderDomainRegistrationProperty
            Get
                Dim loOrderDomainRegistrationProperty As OrderDomainRegistrationProperty = Nothing

                Try
                    ' This is a lazy load: a name not yet in memory is fetched from the database
                    ' once and then cached in the list, so later lookups skip the database.
                    If Me.Contains(PropertyName, loOrderDomainRegistrationProperty) = False Then
                        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("OrderDomainRegistrationProperty '{0}' is not in the collection. Attempting to retrieve the OrderDomainRegistrationProperty from the database.", PropertyName))

                        OrderDomainRegistrationPropertyEngine.GetInstance().GetOrderDomainRegistrationProperty(_OrderDomainRegistrationId, PropertyName, loOrderDomainRegistrationProperty)

                        ' A name with no row in the database is not added, so the next lookup for
                        ' it queries the database again.
                        If (loOrderDomainRegistrationProperty Is Nothing) = False Then
                            Me.Add(loOrderDomainRegistrationProperty)
                        End If
                    End If
                Catch ex As Exception
                    SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("The exception '{0}' occurred while attempting to retrieve the OrderDomainRegistrationProperty '{1}' from the collection.", ex.Message, PropertyName))
                    Throw
                End Try

                Return loOrderDomainRegistrationProperty
            End Get
        End Property

        ''' <summary>
        '''  Creates a new DomainRegistrationPropertyValue.
        ''' </summary>
        Public Function Create(ByVal PropertyName As String, ByVal PropertyValue As String, ByRef OrderDomainRegistrationPropertyRef As OrderDomainRegistrationProperty) As Result
            ' The engine sets the ByRef object. It is added to the list only on Success, so a
            ' failed create leaves the collection unchanged.
            Dim lrReturn As Result = OrderDomainRegistrationPropertyEngine.GetInstance().Create(_OrderDomainRegistrationId, PropertyName, PropertyValue, OrderDomainRegistrationPropertyRef)

            If lrReturn.Status = ResponseStatus.Success Then
                Me.Add(OrderDomainRegistrationPropertyRef)
            End If

            Return lrReturn
        End Function


        ''' <summary>
        ''' Removes the specified DomainRegistrationProperty from the database and Cache.
        ''' </summary>
        ''' <param name="PropertyName">The name of the DomainRegistrationProperty to be deleted.</param>
        ''' <returns> The list of error codes associated with the operation. If the operation was
        ''' succesful, then the list will contain a success code. </returns>
        Public Function Delete(ByVal PropertyName As String) As SOLTAVIK.Helm.Response.Result
            Dim loProperty As OrderDomainRegistrationProperty
            Dim lrReturn As SOLTAVIK.Helm.Response.Result = Nothing

            loProperty = Nothing

            ' This checks only what is already in memory and does not load from the database the
            ' way Entry does. A property never looked up returns a bare Warning result with no
            ' message.
            If Me.Contains(PropertyName, loProperty) = True Then
                lrReturn = loProperty.Delete()
            Else
                lrReturn = New Result()
                lrReturn.Status = ResponseStatus.Warning
            End If

            Return lrReturn
        End Function

        ''' <summary>
        ''' Determines if the provided DomainRegistrationPropertyValue object is in the collection.
        ''' </summary>
        ''' <param name="PropertyName">The DomainRegistrationPropertyValue name to extract from the collection.</param>
        ''' <param name="OrderDomainRegistrationPropertyRef">The DomainRegistrationPropertyValue object that is updated with the object instance contained
        ''' in the collection.</param>
        ''' <returns>True - The object is contained in the collection and is returned by reference.</returns>
        ''' <returns>False - The object is not contained in the collection.</returns>
        Overloads Function Contains(ByVal PropertyName As String, ByRef OrderDomainRegistrationPropertyRef As OrderDomainRegistrationProperty) As Boolean
            Return MyBase.Contains(PropertyName, OrderDomainRegistrationPropertyRef)
        End Function

        ''' <summary>
        ''' Determines if the provided DomainRegistrationPropertyValue object is in the collection.
        ''' </summary>
        ''' <param name="OrderDomainRegistrationPropertyRef">The DomainRegistrationPropertyValue object that is updated with the object instance contained
        ''' in the collection.</param>
        ''' <returns>True - The object is contained in the collection and is returned by reference.</returns>
        ''' <returns>False - The object is not contained in the collection.</returns>
        Overloads Function Contains(ByRef OrderDomainRegistrationPropertyRef As OrderDomainRegistrationProperty) As Boolean
            ' Matching is by Key, which is the current PropertyName, so a renamed object is
            ' searched for under its new name.
            Return MyBase.Contains(OrderDomainRegistrationPropertyRef.Key)
        End Function

        ''' <summary>
        ''' Determines if the provided DomainRegistrationPropertyValue object is in the collection.
        ''' </summary>
        ''' <param name="PropertyName">The DomainRegistrationPropertyValue name to extract from the collection.</param>
        ''' <returns>True - DomainRegistrationPropertyValue is in the collection.</returns>
        ''' <returns>False - DomainRegistrationPropertyValue is not in the collection.</returns>
        Overloads Friend Function Contains(ByVal PropertyName As String) As Boolean
            Return MyBase.Contains(PropertyName)
        End Function

#End Region

#End Region

    End Class

End Namespace
