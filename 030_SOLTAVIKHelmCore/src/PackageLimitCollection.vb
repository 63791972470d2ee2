' Keeps a typed list of package limits that works as a lookup cache and can be filtered into new,
' independent collections. Entry checks the list first using a composite string key from Contains.
' Only on a miss does it ask PackageLimitEngine, and it stores a successful result so the next
' call with the same key is served from memory. The filtering members each build a
' HelmCollectionFilter of string criteria and let the base Filter copy the matches into a fresh
' PackageLimitCollection. TotalUsage adds up Usage over whatever the collection currently holds.
Imports SOLTAVIK
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

Public NotInheritable Class PackageLimitCollection
    Inherits HelmObjectList(Of PackageLimit)

    Private Const ClassName As String = "PackageLimitCollection"

#Region " Constructor "
    ''' <summary>
    ''' Friend, so only code in this assembly can create instances.
    ''' </summary>
    Friend Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", _
                       "Creating a new object instance.")
    End Sub

#End Region

#Region " Properties "
    ''' <summary>
    ''' Hides the base indexer so callers get a PackageLimit without casting.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item( _
        ByVal Index As Integer) As PackageLimit
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

#End Region

#Region " Methods "
    ''' <summary>
    ''' Cache-or-load lookup. It returns Nothing when the limit is neither cached nor successfully
    ''' loaded. The cache key leaves out ParentPlanTemplateId, so two lookups that differ only in
    ''' that value resolve to the same cached entry.
    ''' </summary>
    Public Overloads ReadOnly Property Entry(ByVal LimitName As String, _
        ByVal ProviderGuid As Guid, ByVal ProviderTypeCode As Integer, _
        ByVal OnlineServiceTypeCode As Integer, ByVal PackageId As Integer, _
        ByVal ParentPlanTemplateId As Integer) As PackageLimit
        Get
            Dim limit As PackageLimit = Nothing
            Dim res As Result = Nothing

            Try
                ' On a hit, Contains fills limit through its ByRef argument, and the database call
                ' is skipped.
                If Not Me.Contains(LimitName, ProviderGuid, ProviderTypeCode, _
                                   OnlineServiceTypeCode, PackageId, limit) Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", _
                        String.Format("Package Limit (LimitName: {0}, PackageId: {1}, ProviderGuid: {2}, ProviderTypeCode: {3}, OnlineServiceTypeCode: {4}, ParentPlanTemplateId: {5}) is not in the collection. Attempting to retrieve the Package Limit from the database.", _
                            LimitName, PackageId, ProviderGuid.ToString(), ProviderTypeCode, OnlineServiceTypeCode, ParentPlanTemplateId))

                    ' limit is tested after this call, so a loaded limit has to come back through
                    ' that argument.
                    res = PackageLimitEngine.GetLimit(LimitName, _
                    PackageId, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, ParentPlanTemplateId, limit)

                    ' A failed status or a null limit is not cached, so a later call will query
                    ' again.
                    If res.Status = ResponseStatus.Success AndAlso Not limit Is Nothing Then
                        Me.Add(limit)
                    End If
                End If
            Catch ex As Exception
                ' The exception is logged and swallowed, and the caller gets limit as it stands,
                ' which may be Nothing.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", _
                    String.Format("The exception {0} occurred while attempting to retrieve the Package Limit from the collection.", ex.Message))
            End Try

            Return limit
        End Get
    End Property

    Public Overloads ReadOnly Property OnlineServiceType(ByVal Type As Integer, _
            ByVal IsSystem As Boolean) As PackageLimitCollection
        Get
            Dim collectionFilter As New HelmCollectionFilter

            ' Assigning to the property name sets its return value, and Filter fills that new
            ' collection.
            OnlineServiceType = New PackageLimitCollection

            collectionFilter.Criteria.Add(New HelmCollectionFilterCriteria( _
                "OnlineServiceType.Code", FilterOperators.Equal, Type.ToString))

            collectionFilter.Criteria.Add(New HelmCollectionFilterCriteria( _
                "IsSystem", FilterOperators.Equal, IsSystem.ToString))

            ' Both criteria go in one filter, so a limit has to match the service type code and
            ' the IsSystem flag.
            Me.Filter(collectionFilter, OnlineServiceType)
        End Get
    End Property

    Public Overloads ReadOnly Property ProviderType(ByVal Type As Integer) _
        As PackageLimitCollection
        Get
            Dim collectionFilter As New HelmCollectionFilter

            ProviderType = New PackageLimitCollection

            collectionFilter.Criteria.Add(New HelmCollectionFilterCriteria( _
                "ProviderType.Code", FilterOperators.Equal, Type.ToString))

            Me.Filter(collectionFilter, ProviderType)
        End Get
    End Property

    Public ReadOnly Property SystemType() As PackageLimitCollection
        Get
            Dim collectionFilter As New HelmCollectionFilter

            ' System limits are those with IsSystem True and an online service type code of "0".
            SystemType = New PackageLimitCollection

            collectionFilter.Criteria.Add(New HelmCollectionFilterCriteria( _
                "IsSystem", FilterOperators.Equal, Boolean.TrueString))

            collectionFilter.Criteria.Add(New HelmCollectionFilterCriteria( _
                "OnlineServiceType.Code", FilterOperators.Equal, "0"))

            Me.Filter(collectionFilter, SystemType)
        End Get
    End Property

    ''' <summary>
    ''' Adds into the Long return variable, so an empty collection gives 0.
    ''' </summary>
    Friend ReadOnly Property TotalUsage() As Long
        Get
            For Each limit As PackageLimit In Me
                TotalUsage += limit.Usage
            Next
        End Get
    End Property

    Public Overloads Function Contains(ByVal LimitName As String, _
        ByVal ProviderGuid As Guid, ByVal ProviderTypeCode As Integer, _
        ByVal OnlineServiceTypeCode As Integer, ByVal PackageId As Integer, _
        ByRef PackageLimitRef As PackageLimit) As Boolean

        ' Builds a key such as "Disk|<GUID in upper case>|2|5|10". Upper-casing the GUID makes
        ' matching independent of letter case.
        Return Me.Contains( _
            String.Concat(LimitName, "|", ProviderGuid.ToString.ToUpper, "|", ProviderTypeCode, "|", OnlineServiceTypeCode, "|", PackageId), _
            PackageLimitRef)
    End Function

    ''' <summary>
    ''' Keeps only limits whose PackageId equals the one given, dropping entries that belong to
    ''' other packages.
    ''' </summary>
    Friend Function ExcludeInherited(ByVal PackageId As Integer) As PackageLimitCollection
        Dim collectionFilter As New HelmCollectionFilter

        ExcludeInherited = New PackageLimitCollection

        collectionFilter.Criteria.Add(New HelmCollectionFilterCriteria( _
            "PackageId", FilterOperators.Equal, PackageId.ToString))


        Me.Filter(collectionFilter, ExcludeInherited)

    End Function

#End Region

End Class
