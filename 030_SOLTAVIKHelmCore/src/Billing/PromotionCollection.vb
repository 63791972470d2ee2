Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

Namespace Billing

    ''' <summary>
    ''' A collection of Promotion Codes
    ''' </summary>
    Public NotInheritable Class PromotionCollection
        Inherits HelmObjectList(Of Promotion)

#Region " Private Properties "
        Private Const ClassName As String = "PromotionCollection"
#End Region

#Region " Public Interface "

#Region " Constructors "
        ''' <summary>
        ''' Friend, so only this assembly creates collections.
        ''' </summary>
        Friend Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub
#End Region

#Region " Overloaded Instance "
        ''' <summary>
        ''' Gets an instance of the Promotion in the collection by its index.
        ''' </summary>
        ''' <param name="Index">The index of the Promotion in the collection</param>
        Default Public Overloads ReadOnly Property Entry(ByVal Index As Integer) As Promotion
            Get
                Return MyBase.Item(Index)
            End Get
        End Property

        ''' <summary>
        ''' Gets an instance of the Promotion in the collection by Code and Account id
        ''' </summary>
        ''' <param name="PromotionCode">THe Code of the Promotion</param>
        ''' <param name="AccountId">The account Id of the Promotion</param>
        Default Friend Overloads ReadOnly Property Entry(ByVal PromotionCode As String, ByVal AccountId As Integer) As Promotion
            Get
                ' The collection is searched first, then PromotionEngine, and a promotion found
                ' there is added so later lookups hit the collection. Returns Nothing when none is
                ' found or an exception occurs; the exception is logged and swallowed.
                Dim Promotion As Promotion = Nothing
                Dim Result As Helm.Response.Result = Nothing
                Try
                    If Not Contains(PromotionCode, AccountId, Promotion) Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Promotion {0} is not in the collection. Attempting to retrieve the Promotion from the database.", PromotionCode))
                        Result = PromotionEngine.GetInstance.GetPromotion(PromotionCode, AccountId, Promotion)
                        If Result.Status = ResponseStatus.Success AndAlso Not Promotion Is Nothing Then Add(Promotion)
                    End If
                Catch ex As System.Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Promotion {1} from the collection.", ex.Message, PromotionCode))
                End Try
                Return Promotion
            End Get
        End Property
#End Region

#Region " Promotion Extension Methods "
        ''' <summary>
        ''' Determines whether or not a Promotion exists in this collection.
        ''' </summary>
        ''' <param name="PromotionCode">The code to search for</param>
        Friend Overloads Function Contains(ByVal PromotionCode As String, ByVal AccountId As Integer, ByRef PromotionRef As Promotion) As Boolean
            ' The key must match Promotion.Key, which is the code and account id joined by "|". A
            ' different format would make every lookup miss and fall through to PromotionEngine.
            Return MyBase.Contains(PromotionCode & "|" & AccountId, PromotionRef)
        End Function
#End Region

#End Region

    End Class
End Namespace
