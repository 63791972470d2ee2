Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

Namespace Billing

    ''' <summary>
    ''' A collection of zero or more OrderDomainRegistration objects.
    ''' </summary>
    Public Class OrderDomainRegistrationCollection

        Inherits HelmObjectList(Of OrderDomainRegistration)

#Region " Constructors "

        ''' <summary>
        ''' Creates a new instance of the OrderDomainRegistrationCollection log object.
        ''' </summary>
        ''' <remarks>This constructor is not designed to be used directly. Instead, users should construct an Order object and use the properties within in order to populate the OrderDomainRegistration collection.</remarks>
        Friend Sub New()
            ' Being Friend, this constructor can only be called from code in this assembly.
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
        End Sub

#End Region

#Region " Privates "

        ''' <summary>
        ''' The name of this class.
        ''' </summary>
        Private Const CLASS_NAME As String = "OrderDomainRegistrationCollection"

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' Returns the OrderDomainRegistration at the given index of the collection.
        ''' </summary>
        Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As OrderDomainRegistration
            Get
                Return MyBase.Item(Index)
            End Get
        End Property

        ''' <summary>
        ''' Returns the OrderDomainRegistration object from the current collection which match the given OrderDomainRegistrationId otherwise returns Nothing.
        ''' </summary>
        ''' <remarks>User calling this method should set the OrderDomainRegistrationId in order to retrieve the OrderDomainRegistration.</remarks>
        Public Overloads ReadOnly Property Entry(ByVal OrderDomainRegistrationId As Integer) As OrderDomainRegistration
            Get
                Dim Result As Result = Nothing
                Dim OrderDomainRegistrationObj As OrderDomainRegistration = Nothing

                Try
                    ' The lookup is by the id as a string, matching OrderDomainRegistration.Key,
                    ' so an unsaved line is found under -1.
                    If Contains(OrderDomainRegistrationId, OrderDomainRegistrationObj) = False Then
                        'Couldn't find the OrderDomainRegistration in the collection so load it from the database
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("OrderDomainRegistration Id '{0}' is not in the collection. Attempting to retrieve the OrderDomainRegistration from the database.", OrderDomainRegistrationId))
                        ' On a miss the engine is asked, and a loaded line is added so that later
                        ' calls are served from the collection.
                        Result = OrderDomainRegistrationEngine.GetInstance().GetOrderDomainRegistration(OrderDomainRegistrationId, OrderDomainRegistrationObj)
                        If Result.Status = ResponseStatus.Success AndAlso OrderDomainRegistrationObj IsNot Nothing Then
                            'Add the OrderDomainRegistration to the collection
                            Add(OrderDomainRegistrationObj)
                        End If
                    End If
                Catch ex As Exception
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("The exception '{0}' occurred while attempting to retrieve the OrderDomainRegistration 'Id' {1} from the collection.", ex.Message, OrderDomainRegistrationId))
                End Try

                ' Whatever the engine left in the reference is returned, even when the status was
                ' not Success, but only a line with a Success status is added. Errors are logged,
                ' not thrown, so the caller may get Nothing.
                Return OrderDomainRegistrationObj
            End Get
        End Property

        ''' <summary>
        ''' Returns a value indicating whether an OrderDomainRegistration with the given Id exists in the collection.
        ''' </summary>
        Friend Overloads Function Contains(ByVal OrderDomainRegistrationId As Integer, ByRef OrderDomainRegistrationRef As OrderDomainRegistration) As Boolean

            'Return whether or not the OrderDomainRegistrationId given is a member of this collection
            Return MyBase.Contains(OrderDomainRegistrationId.ToString(), OrderDomainRegistrationRef)

        End Function

#End Region
    End Class
End Namespace
