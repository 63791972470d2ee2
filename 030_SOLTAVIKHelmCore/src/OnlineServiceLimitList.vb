' Keeps a collection of online service limits and answers queries on it by building
' HelmCollectionFilter criteria and letting the base list's Filter copy matching items into a
' fresh OnlineServiceLimitList. Each query property returns a new list and leaves the current one
' unchanged. Entry works as a load-on-demand cache: it looks an item up through the composite-key
' Contains overload and only asks OnlineServiceLimitEngine when that lookup misses, adding what it
' loads so later calls find it in memory. TotalUsage sums the usage of whatever the list currently
' holds.
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Base

Public NotInheritable Class OnlineServiceLimitList
    Inherits HelmObjectList(Of OnlineServiceLimit)

#Region " Constants "

    Const CLASS_NAME As String = "OnlineServiceLimitList"

#End Region

#Region " Properties "

    ''' <summary>
    ''' Matches items whose IsSystem compares equal to Boolean.TrueString ("True"), the same text
    ''' that IsSystem.ToString gives in the default property below.
    ''' </summary>
    Public ReadOnly Property SystemType() As OnlineServiceLimitList
        Get
            Dim collectionFilter As New HelmCollectionFilter
            Dim list As New OnlineServiceLimitList

            collectionFilter.Criteria.Add(New HelmCollectionFilterCriteria("IsSystem", FilterOperators.Equals, Boolean.TrueString))

            Me.Filter(collectionFilter, list)

            Return list
        End Get
    End Property

    ''' <summary>
    ''' As the default property, list(code, isSystem) filters on both the service type code and the
    ''' system flag. For example, (3, False) matches items whose OnlineServiceType.Code equals "3"
    ''' and whose IsSystem equals "False".
    ''' </summary>
    Default Public Overloads ReadOnly Property OnlineServiceType(ByVal OnlineServiceTypeCode As Integer, ByVal IsSystem As Boolean) As OnlineServiceLimitList
        Get
            Dim collectionFilter As New HelmCollectionFilter
            Dim list As New OnlineServiceLimitList

            collectionFilter.Criteria.Add(New HelmCollectionFilterCriteria("OnlineServiceType.Code", FilterOperators.Equals, OnlineServiceTypeCode.ToString))
            collectionFilter.Criteria.Add(New HelmCollectionFilterCriteria("IsSystem", FilterOperators.Equals, IsSystem.ToString))

            Me.Filter(collectionFilter, list)

            Return list
        End Get
    End Property

    Public ReadOnly Property InUse() As OnlineServiceLimitList
        Get
            Dim collectionFilter As New HelmCollectionFilter
            Dim criteria As HelmCollectionFilterCriteria = Nothing
            Dim list As New OnlineServiceLimitList

            ' Builds a compound criterion: Usage > 0, joined by OrElse to Type = "0", which is
            ' then joined by AndAlso to Usage = "1". How those joins group is decided by
            ' HelmCollectionFilterCriteria.AddCriteria.
            criteria = New HelmCollectionFilterCriteria("Usage", FilterOperators.GreaterThan, "0")
            collectionFilter.Criteria.Add(criteria)

            ' Convert.ToString(CByte(0)) produces the text "0", so Type is compared as a string
            ' like every other filter value.
            criteria = criteria.AddCriteria(New HelmCollectionFilterCriteria("Type", _
                                                                             FilterOperators.Equals, _
                                                                             System.Convert.ToString( _
                                                                                CByte(0))), _
                                                                             FilterAssociationEnum.OrElse)
            criteria = criteria.AddCriteria(New HelmCollectionFilterCriteria("Usage", _
                                                                             FilterOperators.Equals, _
                                                                             "1"), FilterAssociationEnum.AndAlso)

            Me.Filter(collectionFilter, list)

            Return list
        End Get
    End Property

    Friend ReadOnly Property TotalUsage() As Long
        Get
            Dim total As Long = 0

            ' The sum is kept in a Long, and an empty list gives 0. For example, usages 5, 0 and
            ' 12 give 17.
            For Each limit As OnlineServiceLimit In Me
                total = total + limit.Usage
            Next

            Return total
        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' The result is the in-memory item when one exists. Otherwise it is the item the engine
    ''' returns. It is Nothing when neither produces one or when an exception is thrown, because
    ''' exceptions are logged here and not rethrown.
    ''' </summary>
    Friend Function Entry(ByRef OnlineServiceRef As OnlineService, ByVal LimitName As String, ByVal ProviderGuid As Guid, ByVal ProviderTypeCode As Integer, ByVal OnlineServiceTypeCode As Integer) As OnlineServiceLimit
        Dim limit As OnlineServiceLimit = Nothing
        Dim lookupResult As Result = Nothing

        Try
            'Attempt to determine if the limit is already in the collection.
            If Not Me.Contains(LimitName, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, OnlineServiceRef.OnlineServiceId, limit) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                          CLASS_NAME, _
                          "Entry", _
                          String.Format( _
                              "Online Service Limit (LimitName: {0}, OnlineServiceId: {1}, ProviderGuid: {2}, ProviderTypeCode: {3}, OnlineServiceTypeCode: {4}) is not in the collection. Attempting to retrieve the Online Service Limit from the database.", _
                                  LimitName, _
                                  OnlineServiceRef.OnlineServiceId, _
                                  ProviderGuid.ToString, _
                                  ProviderTypeCode, _
                                  OnlineServiceTypeCode))

                'The limit was not, retrieve it from the system.
                lookupResult = OnlineServiceLimitEngine.GetLimit(OnlineServiceRef, LimitName, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, limit)

                'Add the limit to the collection.
                If lookupResult.Status = ResponseStatus.Success AndAlso Not limit Is Nothing Then
                    Me.Add(limit)
                End If
            End If
        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", _
                      CLASS_NAME, _
                      "Entry", _
                      String.Format( _
                          "The exception {0} occurred while attempting to retrieve the Online Service Limit from the collection.", _
                          ex.Message))
        End Try

        Return limit
    End Function

    ''' <summary>
    ''' Joins the five identifying values with "|" into one key and defers to the base keyed
    ''' Contains. The GUID is upper-cased, so name "Disk", codes 2 and 5 and service 17 give
    ''' "Disk|&lt;GUID in upper case&gt;|2|5|17". A hit fills OnlineServiceLimitRef through ByRef.
    ''' </summary>
    Public Overloads Function Contains(ByVal LimitName As String, ByVal ProviderGuid As Guid, ByVal ProviderTypeCode As Integer, ByVal OnlineServiceTypeCode As Integer, ByVal OnlineServiceId As Integer, ByRef OnlineServiceLimitRef As OnlineServiceLimit) As Boolean
        Return Me.Contains(LimitName & "|" & ProviderGuid.ToString.ToUpper & "|" & ProviderTypeCode & "|" & OnlineServiceTypeCode & "|" & OnlineServiceId, OnlineServiceLimitRef)
    End Function

#End Region

End Class
