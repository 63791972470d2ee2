Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Security

Namespace Billing
    ''' <summary>
    ''' Represents a collection of Plan Cost objects.
    ''' </summary>
    Public NotInheritable Class PlanCostCollection
        Inherits HelmObjectList(Of PlanCost)
#Region "Declarations"
        Private Const ClassName As String = "PlanCostCollection"
#End Region

#Region "Constructor"
        ''' <summary>
        ''' Creates a new object instance.
        ''' </summary>
        Friend Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub
#End Region

#Region "Functions"
        ''' <summary>
        ''' Contains the specified PlanCostID. 
        ''' </summary>
        ''' <param name="PlanCostId">The PlanCostID to check for existence in the collection.</param>
        ''' <param name="PlanCostRef">A Plan Cost object is returned via this parameter if the Plan Cost Id is already in the collection.</param>
        ''' <returns>TRUE if the ID already exists in the collection. FALSE otherwise.</returns>
        Friend Overloads Function Contains(ByVal PlanCostId As Integer, ByRef PlanCostRef As PlanCost) As Boolean
            ' The ID is passed on in its string form, so ID 42 is looked up under "42".
            Return Me.Contains(PlanCostId.ToString(), PlanCostRef)
        End Function

#End Region

#Region "Properties"
        ''' <summary>
        ''' Plan Cost object interface.
        ''' </summary>
        ''' <param name="Index">The index within the collection to retrieve.</param>
        Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) As PlanCost
            Get
                Return MyBase.Item(Index)
            End Get
        End Property

        ''' <summary>
        ''' Gets a Plan Cost entry within the collection (if it already exists).
        ''' </summary>
        ''' <param name="PlanCostId">The Plan Cost Id to retrieve from the collection.</param>
        ''' <returns>
        ''' If a Plan Cost already exists within the collection with the id specified
        ''' then a reference to that object is returned. Nothing otherwise.
        ''' </returns>
        Public Overloads ReadOnly Property Entry(ByVal PlanCostId As Integer) As PlanCost
            Get
                Const MethodName As String = "Entry"
                Dim PlanCostRef As PlanCost = Nothing
                Dim Result As Result = Nothing

                Try
                    ' When the cost is already held, Contains fills PlanCostRef and storage is not
                    ' read.
                    If Not Contains(PlanCostId, PlanCostRef) Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, MethodName, String.Format("Plan Cost Id {0} is not in the collection. Attempting to retrieve the Plan Cost from the database.", PlanCostId))
                        'Load the Plan Cost object.
                        Result = PlanCostEngine.GetPlanCost(PlanCostId, PlanCostRef)

                        ' Only a successful, non-empty load is kept, so a failed lookup is tried
                        ' against storage again on the next call.
                        If Result.Status = ResponseStatus.Success AndAlso Not PlanCostRef Is Nothing Then
                            'If it exists and there are no issues, add it.
                            Me.Add(PlanCostRef)
                        End If
                    End If
                Catch ex As Exception
                    ' Errors are logged, not raised. The caller gets whatever PlanCostRef held
                    ' when the error occurred, which may be Nothing.
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, MethodName, String.Format("The exception {0} occurred while attempting to retrieve the Plan Cost Id {1} from the collection.", ex.Message, PlanCostId))
                End Try

                ' Nothing when the cost is neither held nor loaded.
                Return PlanCostRef
            End Get
        End Property

        ''' <summary>
        ''' Builds a new collection on each call from the costs this collection already holds. It
        ''' does not load anything from storage.
        ''' </summary>
        Public ReadOnly Property Available() As PlanCostCollection
            Get
                Dim PlanCosts As PlanCostCollection = New PlanCostCollection
                Dim CurrentDateTime As Long
                Dim filterCriteria As HelmCollectionFilter = New HelmCollectionFilter

                'Get the current time so we use the same time through out the call.
                CurrentDateTime = Date.Now.Ticks()

                'Grab all of the PlanItems that are marked to be available and their Available Start/End Date Time has passed.
                filterCriteria.Criteria.Add(New HelmCollectionFilterCriteria("IsAvailable", FilterOperators.Equal, Boolean.TrueString))
                ' Both date bounds are inclusive. A cost whose start or end ticks equal the
                ' current ticks counts as available.
                filterCriteria.Criteria.Add(New HelmCollectionFilterCriteria("AvailableStartDateTicks", FilterOperators.LessThanEqual, CurrentDateTime.ToString))
                ' Uses the same tick value as the start check, so both bounds are tested against
                ' one moment.
                filterCriteria.Criteria.Add(New HelmCollectionFilterCriteria("AvailableEndDateTicks", FilterOperators.GreaterThanEqual, CurrentDateTime.ToString))

                'Filter against the criteria set above.
                Me.Filter(filterCriteria, PlanCosts)

                'Return the set found.
                Return PlanCosts
            End Get
        End Property
#End Region
    End Class
End Namespace
