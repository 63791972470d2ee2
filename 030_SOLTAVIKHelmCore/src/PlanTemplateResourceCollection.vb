' Holds PlanTemplateResource items looked up by their "planTemplateId|resourceId" key, and adds
' queries by resource id, provider guid and provider type code. Entry works as a load-through
' cache: it returns an item already held, otherwise it fetches the item from
' PlanTemplateResourceEngine and stores it. Most queries build a HelmCollectionFilter and copy
' matches into a new collection, so results are separate lists.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

Public NotInheritable Class PlanTemplateResourceCollection
    Inherits HelmObjectList(Of PlanTemplateResource)

#Region "Private"
    Private Const ClassName As String = "PlanTemplateResourceCollection"
#End Region

#Region "Public"
    Public Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

    ''' <summary>
    ''' Typed indexer that returns base list items as PlanTemplateResource.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(ByVal Index As Int32) As PlanTemplateResource
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Builds the key the same way as PlanTemplateResource.Key; both must keep the same format or
    ''' lookups miss. The found item is returned through the ByRef argument.
    ''' </summary>
    Friend Overloads Function Contains(ByVal PlanTemplateId As Int32, ByVal ResourceId As Int32, ByRef PlanTemplateResourceRef As PlanTemplateResource) As Boolean
        Return MyBase.Contains(PlanTemplateId & "|" & ResourceId, PlanTemplateResourceRef)
    End Function

    Public Overloads Function Contains(ByRef PlanTemplateResourceRef As PlanTemplateResource) As Boolean
        Return MyBase.Contains(PlanTemplateResourceRef.Key)
    End Function

    ''' <summary>
    ''' True as soon as any held item shares a ResourceId with any item in ResourcesRef; an empty
    ''' collection on either side gives False.
    ''' </summary>
    Public Overloads Function Contains(ByRef ResourcesRef As ResourceCollection) As Boolean
        Dim resourcesContained As Boolean = False

        For Each templateResource As PlanTemplateResource In Me
            For Each resourceRef As Resource In ResourcesRef
                If (templateResource.ResourceId = resourceRef.ResourceId) Then
                    resourcesContained = True
                    Exit For
                End If
            Next

            If (resourcesContained) Then
                Exit For
            End If
        Next

        Return resourcesContained
    End Function

    ''' <summary>
    ''' Linear scan by resource id that ignores the plan template id, so it matches any template's
    ''' entry for that resource.
    ''' </summary>
    Public Overloads Function Contains(ByVal ResourceId As Int32) As Boolean
        Dim resourcesContained As Boolean = False

        For Each resourceItem As Resource In Me
            If (resourceItem.ResourceId = ResourceId) Then
                resourcesContained = True
                Exit For
            End If
        Next

        Return resourcesContained
    End Function

    ''' <summary>
    ''' Both criteria are joined with AND. The guid is compared as an upper-case string and the type
    ''' code as its decimal string.
    ''' </summary>
    Public Function GetByKey(ByVal ProviderGuid As Guid, ByVal Type As Int32) As PlanTemplateResourceCollection
        Dim resourcesFilterRef As New HelmCollectionFilter
        Dim resourcesFilterCriteriaRef As HelmCollectionFilterCriteria = Nothing
        Dim resourcesRef As New PlanTemplateResourceCollection

        resourcesFilterCriteriaRef = New HelmCollectionFilterCriteria("ProviderGuid", FilterOperators.Equals, ProviderGuid.ToString.ToUpper)
        resourcesFilterCriteriaRef.AddCriteria(New HelmCollectionFilterCriteria("Type.Code", FilterOperators.Equals, Type.ToString), FilterAssociationEnum.AndAssociation)

        resourcesFilterRef.Criteria.Add(resourcesFilterCriteriaRef)
        Filter(resourcesFilterRef, resourcesRef)

        Return resourcesRef
    End Function

    Public Function GetByGuid(ByVal ProviderGuid As Guid) As PlanTemplateResource
        Dim resourcesFilterRef As New HelmCollectionFilter
        Dim resourceRef As PlanTemplateResource = Nothing
        Dim resourcesRef As New PlanTemplateResourceCollection

        resourcesFilterRef.Criteria.Add(New HelmCollectionFilterCriteria("ProviderGuid", FilterOperators.Equals, ProviderGuid.ToString.ToUpper))
        Filter(resourcesFilterRef, resourcesRef)

        ' Returns the first match in filter order, or Nothing when none match.
        If (resourcesRef.Count <> 0) Then
            resourceRef = resourcesRef(0)
        End If

        Return resourceRef
    End Function

    Public Function ContainsType(ByVal Type As Int32) As Boolean
        Dim resourcesFilterRef As New HelmCollectionFilter
        Dim resourcesRef As New PlanTemplateResourceCollection

        resourcesFilterRef.Criteria.Add(New HelmCollectionFilterCriteria("Type.Code", FilterOperators.Equals, Type.ToString))
        Filter(resourcesFilterRef, resourcesRef)

        Return (resourcesRef.Count <> 0)
    End Function
#End Region

#Region "Friend"
    ''' <summary>
    ''' Returns the cached item if present. Otherwise it asks the engine and adds the result only on
    ''' success with a non-null item. Exceptions are logged, not thrown, and the caller then
    ''' receives whatever reference was set, which may be Nothing.
    ''' </summary>
    Friend Function Entry(ByRef PlanTemplateRef As PlanTemplate, ByVal ResourceId As Int32) As PlanTemplateResource
        Dim planTemplateResourceRef As PlanTemplateResource = Nothing
        Dim statusResult As Result = Nothing

        Try
            If (Not Contains(PlanTemplateRef.PlanTemplateId, ResourceId, planTemplateResourceRef)) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Plan Template Resource (Plan Template Id: {0}, Resource Id: {1}) is not in the collection. Attempting to retrieve the Plan Template Resource from the database.", PlanTemplateRef.PlanTemplateId, ResourceId))

                statusResult = PlanTemplateResourceEngine.GetResource(PlanTemplateRef, ResourceId, planTemplateResourceRef)

                If (statusResult.Status = ResponseStatus.Success AndAlso Not planTemplateResourceRef Is Nothing) Then
                    Add(planTemplateResourceRef)
                End If
            End If
        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Plan Template Resource (Plan Template Id: {1}, Resource Id: {2}) from the collection.", ex.Message, PlanTemplateRef.PlanTemplateId, ResourceId))
        End Try

        Return planTemplateResourceRef
    End Function
#End Region
End Class
