Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

Imports SOLTAVIK.Base


Namespace Billing
    ''' -----------------------------------------------------------------------------
    ''' Project	 : SOLTAVIK.Helm.Core.dll
    ''' Class	 : Billing.DeferredPaymentCollection
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' The DeferredPaymentCollection class is a collection of DeferredPayment 
    ''' instances.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public NotInheritable Class DeferredPaymentCollection
        Inherits HelmObjectList(Of DeferredPayment)

#Region " GLOBAL CONSTANTS "

        ''' <summary>
        ''' Source name passed to every log call from this class.
        ''' </summary>
        Private Const ClassName As String = "DeferredPaymentCollection"

#End Region

#Region " Object Constructors "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Initialises a new instance of the DeferredPaymentCollection class.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Sub New()
            MyBase.new()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub

#End Region

#Region " Public Properties "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Return a reference to an entry in the list.
        ''' </summary>
        ''' <param name="Index">The list index of the entry to retrieve.</param>
        ''' <value>Returns the requested entry if it is present. Nothing otherwise.</value>
        ''' -----------------------------------------------------------------------------
        Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) As DeferredPayment
            Get
                ' Shadows hides the base indexer only when the list is used through this type;
                ' through a base reference the base indexer is called instead.
                Return MyBase.Item(Index)
            End Get
        End Property

#End Region

#Region " Public Methods "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Returns an entry matching the supplied deferred payment id.
        ''' </summary>
        ''' <param name="DeferredPaymentId">The id of the Deferred Payment object to retrieve 
        ''' from the list.</param>
        ''' -----------------------------------------------------------------------------
        Public ReadOnly Property Entry(ByVal DeferredPaymentId As Integer) As DeferredPayment
            Get
                ' Create a default reference to a deferred payment.
                Dim objDeferredPayment As DeferredPayment = Nothing

                ' Create a default Response object.
                Dim objResult As Result = Nothing

                ' Any exception from the lookup or the database call is logged and swallowed, so
                ' callers never see it and get back Nothing or whatever reference had been set
                ' before the failure.
                Try
                    ' Only a cache miss reaches the database. A failed or empty load is not
                    ' remembered, so repeated requests for an absent id query the database every
                    ' time.
                    If (Not Contains(DeferredPaymentId, objDeferredPayment)) Then
                        Log.Debug _
                            ("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format( _
                             "Deferred Payment Type Id {0} is not in the collection. Attempting to retrieve the Deferred Payment Type from the database.", DeferredPaymentId))

                        ' Retrieve the requested Deferred Payment from the database.
                        ' Note: This call is made only to the engine, since the collection
                        ' is accessing directly the engine. We don't want to trigger a cascade
                        ' of calls...
                        objResult = DeferredPaymentEngine.GetInstance.GetDeferredPayment(DeferredPaymentId, objDeferredPayment)

                        ' Did we receive a positive response from retrieving the Deferred Payment?
                        If (objResult.Status = ResponseStatus.OK AndAlso Not objDeferredPayment Is Nothing) Then
                            ' Then add the Deferred Payment object to the collection
                            MyBase.Add(objDeferredPayment)
                        End If
                    End If
                Catch objException As Exception
                    ' An error occured while attempting to retrieve the deferred payment from
                    ' the database. Log the call
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format( _
                              "The exception {0} occurred while attempting to retrieve the Deferred Payment Type Id {1} from the collection.", _
                              objException.Message, DeferredPaymentId))
                End Try

                ' Nothing is returned when the id is absent, the load fails or an exception
                ' occurs, so callers must test the result.
                Return objDeferredPayment
            End Get
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Checks if an entry matching the supplied deferred payment id is in the list.
        ''' </summary>
        ''' <param name="DeferredPaymentId">The id of the Deferred Payment object to confirm 
        ''' is in the collection.</param>
        ''' <param name="DeferredPaymentRef">Returns a reference to the Deferred Payment object if 
        ''' it is present. Returns Nothing otherwise.</param>
        ''' <returns>True if the entry is present in the list, False otherwise.</returns>
        ''' -----------------------------------------------------------------------------
        Public Function Contains(ByVal DeferredPaymentId As Integer, ByRef DeferredPaymentRef As DeferredPayment) As Boolean
            ' The id is passed to the base lookup as its text form, so a match depends on entries
            ' being keyed by that same text.
            Return MyBase.Contains(DeferredPaymentId.ToString(), DeferredPaymentRef)
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Provides direct wrapped access to the DeferredPaymentEngine class.
        ''' </summary>
        ''' <param name="AccountId">The id of the account this deferred payment
        ''' pertains to.</param>
        ''' <param name="DeferredPaymentTypeId">The type of the deferred payment.</param>
        ''' <param name="DeferredPaymentStatusId">The deferred payment status of the
        ''' Deferred Payment.</param>
        ''' <param name="Amount">The amount of the deferred payment.</param>
        ''' <param name="Paid">Boolean indicating if the deferred payment has 
        ''' been effected.</param>
        ''' <param name="PaymentRef">The payment reference specified by the account 
        ''' holder.</param>
        ''' <param name="Notes">The notes of the Deferred Payment.</param>
        ''' <param name="DeferredPaymentRef">Returns a reference to the newly created deferred 
        ''' payment instance.</param>
        ''' <returns>Returns a Result object indicating success or failure of the call.</returns>
        ''' -----------------------------------------------------------------------------
        Public Function Create(ByVal AccountId As Integer, ByVal DeferredPaymentTypeId As Integer, ByVal DeferredPaymentStatusId As Integer, ByVal Amount As Decimal, ByVal Paid As Boolean, ByVal PaymentRef As String, ByVal Notes As String, ByRef DeferredPaymentRef As DeferredPayment) As Result
            Dim objResult As Result

            ' The engine is called directly and the new instance is added here, so it is available
            ' without a database reload.
            objResult = DeferredPaymentEngine.GetInstance().Create( _
             AccountId, _
             DeferredPaymentTypeId, _
             DeferredPaymentStatusId, _
             Amount, _
             Paid, _
             PaymentRef, _
             Notes, _
             DeferredPaymentRef)

            ' Add the newly created deferred payment to the collection if success
            If (objResult.Status = ResponseStatus.OK) Then
                ' The list is only added to on an OK status. On failure it is left unchanged and
                ' DeferredPaymentRef holds whatever the engine returned.
                Me.Add(DeferredPaymentRef)
            End If

            Return objResult
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Deletes a deferred payment from the database.
        ''' </summary>
        ''' <param name="DeferredPaymentId">The id of the deferred payment 
        ''' to delete.</param>
        ''' <returns>Returns a Result object indicating success or failure of the call.</returns>
        ''' -----------------------------------------------------------------------------
        Public Function Delete(ByVal DeferredPaymentId As Integer) As Result
            ' Create a default response.
            Dim objResult As Result

            ' Create the deferred payment object to delete from the database.
            Dim objDeferredPayment As DeferredPayment = Nothing

            ' Does the collection already contain this object?
            If (Contains(DeferredPaymentId, objDeferredPayment)) Then
                ' Delete the deferred payment from the database.
                objResult = objDeferredPayment.Delete()
            Else
                ' Construct a new Result object.
                objResult = New Result()

                ' Report the error condition.
                objResult.Status = ResponseStatus.NOTFOUND
            End If

            Return objResult
        End Function

#End Region

    End Class
End Namespace
