Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

Namespace Billing

    ''' <summary>
    ''' This collection contains a list of ExtraFeatureCost that can be used to register for a module.
    ''' </summary>
    Public NotInheritable Class ExtraFeatureCostCollection
        Inherits SOLTAVIK.Base.HelmObjectList(Of ExtraFeatureCost)

#Region " Private Members "

        Private Const ClassName As String = "ExtraFeatureCostCollection"

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Friend, so only this assembly can create the collection.
        ''' </summary>
        Friend Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' Returns the extra feature cost at the supplied index.
        ''' </summary>
        ''' <value>Index</value>
        ''' <returns>ExtraFeatureCost</returns>
        Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As ExtraFeatureCost
            Get
                Return MyBase.Item(Index)
            End Get
        End Property

        ''' <summary>
        ''' Returns the extra feature cost for the supplied Extra Feature Id.
        ''' </summary>
        ''' <param name="ExtraFeatureCostId">Extra Feature Cost Id</param>
        ''' <value>Extra Feature Cost Id</value>
        ''' <returns>ExtraFeatureCost</returns>
        Public ReadOnly Property Entry(ByVal ExtraFeatureCostId As Integer) As ExtraFeatureCost
            Get
                Dim ExtraFeatureCostObj As ExtraFeatureCost = Nothing

                ' A failed lookup or an exception is only logged, never rethrown, so callers must
                ' be ready for Nothing.
                Try

                    '' Check if the extra feature cost is in the collection.
                    If Not (Contains(ExtraFeatureCostId, ExtraFeatureCostObj)) Then

                        '' The extra feature cost isn't into the collection. Attempt to retrieve the extra feature cost from the database.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Extra Feature Cost Id {0} is not in the collection. Attempting to retrieve the Extra Feature Cost from the database.", ExtraFeatureCostId))
                        Dim Result As Result = Billing.ExtraFeatureCostEngine.GetInstance.GetExtraFeatureCost(ExtraFeatureCostId, ExtraFeatureCostObj)
                        ' Only a successful, non-null load is cached; a failed load is not stored,
                        ' so the next call tries storage again.
                        If Result.Status = ResponseStatus.Success AndAlso Not (ExtraFeatureCostObj Is Nothing) Then
                            '' Add the extra feature cost to the collection.
                            Add(ExtraFeatureCostObj)

                        End If
                    End If

                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Extra Feature Cost Id {1} from the collection.", ex.Message, ExtraFeatureCostId))
                End Try

                Return ExtraFeatureCostObj
            End Get
        End Property

        ''' <summary>
        ''' This returns only those extra feature costs that are available at this moment i.e. as of now.
        ''' </summary>
        Public ReadOnly Property Available() As ExtraFeatureCostCollection
            Get
                Dim MyCollection As ExtraFeatureCostCollection = Nothing
                MyCollection = Me
                ' A new collection is built, so it is a snapshot and is empty rather than Nothing
                ' when nothing qualifies.
                Dim ValidExtraFeatureCosts As New Billing.ExtraFeatureCostCollection
                ' Time is read once so every entry is checked against the same instant. Both
                ' bounds are inclusive: an entry whose end ticks equal this value still counts.
                ' DateTime.Now is local time, so stored ticks must be local too.
                Dim Ticks As Long = DateTime.Now.Ticks
                For Each ExtraFeatureCostObj As ExtraFeatureCost In MyCollection
                    If ExtraFeatureCostObj.IsAvailable AndAlso ExtraFeatureCostObj.AvailableStartDateTicks <= Ticks AndAlso _
                        ExtraFeatureCostObj.AvailableEndDateTicks >= Ticks Then
                        ValidExtraFeatureCosts.Add(ExtraFeatureCostObj)
                    End If
                Next
                Return ValidExtraFeatureCosts
            End Get
        End Property

#End Region

#Region " Event Handlers "

#End Region

#Region " Methods "

        ''' <summary>
        ''' Checks if the Extra Feature Cost Id is in the collection.
        ''' </summary>
        ''' <param name="ExtraFeatureCostId">Extra Feature Cost Id</param>
        ''' <param name="ExtraFeatureCostRef">By default, is null, else it returns the extra feature cost.</param>
        ''' <returns>True or False</returns>
        Friend Overloads Function Contains(ByVal ExtraFeatureCostId As Integer, ByRef ExtraFeatureCostRef As ExtraFeatureCost) As Boolean

            ' The base list is keyed by the id's string form, so id 42 is looked up as "42".
            Return MyBase.Contains(ExtraFeatureCostId.ToString(), ExtraFeatureCostRef)

        End Function

#End Region

    End Class


End Namespace
