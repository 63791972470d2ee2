' Holds ExtraFeaturePromotion objects looked up by promotion code, account id and extra feature
' id, and acts as a read-through cache in front of ExtraFeaturePromotionEngine. Entry first checks
' the collection through Contains and, on a miss, loads the item from the engine and adds it, so
' later lookups are served from memory.
#Region " U S I N G "
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
#End Region

Namespace Billing

    Public NotInheritable Class ExtraFeaturePromotionCollection
        Inherits HelmObjectList(Of ExtraFeaturePromotion)

#Region " M E M B E R   V A R I A B L E S "
        Private Const ClassName As String = "ExtraFeaturePromotionCollection"
#End Region

#Region " C O N S T R U C T O R S "
        Friend Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        End Sub
#End Region

#Region " P R O P E R T I E S "

        ''' <summary>
        ''' Shadows the base indexer only to return the typed ExtraFeaturePromotion.
        ''' </summary>
        Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) As ExtraFeaturePromotion
            Get
                Return MyBase.Item(Index)
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing when the item is neither cached nor found by the engine, or when an
        ''' exception occurs. Exceptions are logged and swallowed, never rethrown to the caller.
        ''' </summary>
        Friend Overloads ReadOnly Property Entry(ByVal PromotionCode As String, ByVal AccountId As Integer, ByVal ExtraFeatureId As Integer) As ExtraFeaturePromotion
            Get
                Dim ExtraFeaturePromotionRef As ExtraFeaturePromotion = Nothing
                Dim Result As Result = Nothing

                Try
                    If Not Me.Contains(PromotionCode, AccountId, ExtraFeatureId, ExtraFeaturePromotionRef) Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Extra Feature Promotion (Promotion Code: {0}, Account Id: {1}, Extra Feature Id: {2}) is not in the collection. Attempting to retrieve the Extra Feature Promotion from the database.", PromotionCode, AccountId, ExtraFeatureId))

                        Result = ExtraFeaturePromotionEngine.GetInstance.GetPromotion(PromotionCode, AccountId, ExtraFeatureId, ExtraFeaturePromotionRef)

                        '-- Now that we have a reference to the object requested, add it to the collection.
                        If Result.Status = ResponseStatus.Success AndAlso Not ExtraFeaturePromotionRef Is Nothing Then
                            ' Only a successful, non-Nothing load is cached, so a miss is retried
                            ' against the engine on every later call.
                            Me.Add(ExtraFeaturePromotionRef)
                        End If
                    End If

                Catch Ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Extra Feature Promotion {1} from the collection.", Ex.Message, PromotionCode))
                End Try

                Return ExtraFeaturePromotionRef
            End Get
        End Property

#End Region

#Region " M E T H O D S "
        Friend Overloads Function Contains(ByVal PromotionCode As String, ByVal AccountId As Integer, ByVal ExtraFeatureId As Integer, ByRef ExtraFeaturePromotionRef As ExtraFeaturePromotion) As Boolean
            ' Builds the composite lookup key by joining the three values with "|", for example
            ' "SPRING|42|7" for code SPRING, account 42 and feature 7. A cached item is found only
            ' if it is stored under that same key format.
            Return MyBase.Contains(PromotionCode & "|" & AccountId & "|" & ExtraFeatureId, ExtraFeaturePromotionRef)
        End Function
#End Region

    End Class

End Namespace
