' Holds ExtraFeatureLimit objects, found by a composite string key of limit name, upper-cased
' provider GUID, provider type code, online service type code and extra feature id. Entry first
' searches the collection through Contains and, when nothing is found, loads the limit through
' ExtraFeatureLimitEngine and adds it, so the collection fills as items are requested. Initialised
' builds a new collection holding only entries whose Value is not "0" or whose IsUnlimited is
' true.
Imports SOLTAVIK.Helm.Diagnostics

''' <summary>
''' Represents a collection of ExtraFeatureLimit objects.
''' </summary>
Public NotInheritable Class ExtraFeatureLimitCollection
    Inherits SOLTAVIK.Base.HelmObjectList(Of ExtraFeatureLimit)

#Region "Constants"
    Private Const ClassName As String = "ExtraFeatureLimitCollection"
#End Region

#Region "Constructors"
    Friend Sub New()
        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub
#End Region

#Region "Collection Item"
    Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As ExtraFeatureLimit
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the limit is neither in the collection nor returned by the engine, or
    ''' when an exception occurs. ParentPlanTemplateId is used only for the database fetch, not for
    ''' the collection lookup.
    ''' </summary>
    Public Overloads ReadOnly Property Entry(ByVal LimitName As String, ByVal ProviderGuid As Guid, ByVal ProviderTypeCode As Integer, ByVal OnlineServiceTypeCode As Integer, ByVal ExtraFeatureId As Integer, ByVal ParentPlanTemplateId As Integer) As ExtraFeatureLimit
        Get
            Dim Limit As ExtraFeatureLimit = Nothing
            Dim Response As SOLTAVIK.Helm.Response.Result = Nothing
            Try
                'firstly check that this object is a valid, initialised instance
                If Not Me.Contains(LimitName, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, ExtraFeatureId, Limit) Then
                    'the object does not exist in the collection, try to get it from the DB
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Extra Feature (LimitName: {0} ExtraFeatureId: {1}, ProviderGuid: {2}, ProviderTypeCode: {3}, OnlineServiceTypeCode: {4}) is not in the collection. Attempting to retrieve the Extra Feature Limit from the database.", LimitName, ExtraFeatureId, ProviderGuid.ToString, ProviderTypeCode, OnlineServiceTypeCode))
                    'get the object from the database
                    Response = SOLTAVIK.Helm.Core.ExtraFeatureLimitEngine.GetLimit(LimitName, ExtraFeatureId, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, ParentPlanTemplateId, Limit)
                    'add the object to the collection
                    If Response.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success AndAlso Not Limit Is Nothing Then
                        ' Adding the loaded limit means a later Entry with the same arguments
                        ' finds it in memory without another database call.
                        Me.Add(Limit)
                    End If
                End If
            Catch ex As Exception
                ' The exception is logged and not rethrown, so the caller receives whatever Limit
                ' held at that point, possibly Nothing.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Extra Feature Limit from the collection.", ex.Message))
            End Try
            Return Limit
        End Get
    End Property
#End Region

    ''' <summary>
    ''' A new filtered collection is built on every read, so changes to the result do not affect
    ''' this collection. An entry with Value "0" and IsUnlimited False is left out, while Value "0"
    ''' with IsUnlimited True is kept.
    ''' </summary>
    Public ReadOnly Property Initialised() As ExtraFeatureLimitCollection
        Get
            Dim criteria As SOLTAVIK.Base.HelmCollectionFilterCriteria = Nothing
            Dim filter As New SOLTAVIK.Base.HelmCollectionFilter
            Dim outputList As New ExtraFeatureLimitCollection

            'filter by value
            criteria = New SOLTAVIK.Base.HelmCollectionFilterCriteria("Value", SOLTAVIK.Base.FilterOperators.NotEquals, "0")
            'or by unlimited flag
            criteria.AddCriteria(New SOLTAVIK.Base.HelmCollectionFilterCriteria("IsUnlimited", SOLTAVIK.Base.FilterOperators.EqualTo, Boolean.TrueString), SOLTAVIK.Base.FilterAssociationEnum.OrElse)
            filter.Criteria.Add(criteria)
            'call filter method
            Me.Filter(filter, outputList)

            Return outputList
        End Get
    End Property

#Region "Collection Methods"
    Public Overloads Function Contains(ByVal LimitName As String, ByVal ProviderGuid As Guid, ByVal ProviderTypeCode As Integer, ByVal OnlineServiceTypeCode As Integer, ByVal ExtraFeatureId As Integer, ByRef ExtraFeatureLimitRef As ExtraFeatureLimit) As Boolean
        ' Parts are joined with "|" in a fixed order, and the GUID is upper-cased so the key does
        ' not depend on the case produced by Guid.ToString. For example "Disk", provider type code
        ' 3, online service type code 4 and extra feature id 12 give "Disk|<GUID>|3|4|12".
        Return MyBase.Contains(LimitName & "|" & ProviderGuid.ToString.ToUpper & "|" & ProviderTypeCode & "|" & OnlineServiceTypeCode & "|" & ExtraFeatureId, ExtraFeatureLimitRef)
    End Function
#End Region

End Class
