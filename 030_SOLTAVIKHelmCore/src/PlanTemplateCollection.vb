' Holds PlanTemplate objects and looks them up by id, by name or through their limits. Entry
' checks memory first, then loads a missing template through PlanTemplateEngine and adds it to the
' collection, so later calls for the same id are served from memory. Lookups by id hand the base
' class the id in string form. GetLimits gathers matching limits from every template in the
' collection.
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

Public NotInheritable Class PlanTemplateCollection
    Inherits Base.HelmObjectList(Of PlanTemplate)

#Region "Declarations"
    Private Const ClassName As String = "PlanTemplateCollection"
#End Region


#Region "Constructor"

    'Constructor
    Public Sub New()

        MyBase.New()

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

    End Sub

#End Region


#Region "Public Methods"

    ''' <summary>
    ''' Shadows the base indexer so callers get a PlanTemplate directly, without a cast.
    ''' </summary>
    Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) As PlanTemplate
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ' Add an item to the collection by searching for it first either in memory, or the database if it is not in memory.
    Public ReadOnly Property Entry(ByVal TemplateId As Integer) As PlanTemplate
        Get
            Dim PlanTemplateRef As PlanTemplate = Nothing
            Dim CorrelationResult As Result = Nothing

            Entry = Nothing

            ' An exception is logged and not rethrown, so the caller still gets whatever reference
            ' was set before the failure.
            Try
                'search the collection for the object
                If Not Contains(TemplateId, PlanTemplateRef) Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Plan Template Id {0} is not in the collection. Attempting to retrieve the Plan Template from the database.", TemplateId))

                    'get the object from the database layer
                    CorrelationResult = PlanTemplateEngine.GetPlanTemplate(TemplateId, PlanTemplateRef)

                    'if the object was found then insert it into the collection
                    If CorrelationResult.Status = ResponseStatus.Success AndAlso PlanTemplateRef IsNot Nothing Then MyBase.Add(PlanTemplateRef)

                End If

            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Plan Template Id {1} from the collection.", ex.Message, TemplateId))
            End Try

            'return the reference
            Entry = PlanTemplateRef
        End Get
    End Property


#Region "Collection Methods - Contains()"

    'search collection for an object  reference
    'NOTE: this overriDes the base classes contains() which is protected
    Public Overloads Function Contains(ByVal PlanTemplateId As Integer, ByRef PlanTemplateRef As PlanTemplate) As Boolean
        ' Passes the integer id as a string because the base lookup takes a string key.
        Return (MyBase.Contains(PlanTemplateId.ToString, PlanTemplateRef))
    End Function

    'search collection for an object  reference
    Public Overloads Function ContainsName(ByVal Name As String, ByRef PlanTemplateRef As PlanTemplate) As Boolean
        ContainsName = False

        For Each lEntry As PlanTemplate In Me
            ' The name match ignores case and uses the invariant culture. The first match wins,
            ' and if nothing matches the ByRef argument is left unchanged.
            If String.Compare(lEntry.Name, Name, True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                ContainsName = True
                PlanTemplateRef = lEntry
                Exit For
            End If
        Next
    End Function

#End Region

#Region "Collection Methods - Filter()"

    Public Overloads Function ContainsName(ByVal Name As String) As Boolean
        Dim Filter As New Base.HelmCollectionFilter
        Dim OutCollection As New PlanTemplateCollection

        ' Goes through the base Filter with an Equal criterion on the Name field, so it only
        ' reports whether a match exists and returns no reference.
        Filter.Criteria.Add(New Base.HelmCollectionFilterCriteria("Name", Base.FilterOperators.Equal, Name))
        Me.Filter(Filter, OutCollection)

        ContainsName = (OutCollection.Count <> 0)

    End Function

#End Region

#Region "Corelated Limit Methods"

    Friend Function GetLimits(ByVal Name As String, ByVal ProviderGuid As Guid, ByVal ProviderTypeCode As Integer) As PlanTemplateLimitCollection
        Dim NewCollection As New PlanTemplateLimitCollection

        For Each lEntry As PlanTemplate In Me
            For Each MatchEntry As PlanTemplateLimit In lEntry.GetLimits
                ' Name ignores case, while the provider Guid and type code must match exactly.
                If String.Compare(MatchEntry.Name, Name, True, System.Globalization.CultureInfo.InvariantCulture) = 0 AndAlso (MatchEntry.ProviderGuid.CompareTo(ProviderGuid) = 0 AndAlso MatchEntry.ProviderType.Code = ProviderTypeCode) Then
                    NewCollection.Add(MatchEntry)
                    ' Exit For leaves only the inner loop, so each template adds at most one
                    ' limit. With three templates, two of which match, the result holds two
                    ' limits.
                    Exit For
                End If
            Next
        Next

        Return NewCollection
    End Function

#End Region

#End Region

End Class
