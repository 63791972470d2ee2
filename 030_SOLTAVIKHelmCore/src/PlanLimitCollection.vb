Imports SOLTAVIK.Helm.Diagnostics

''' -----------------------------------------------------------------------------
''' <summary>
''' A collection of Plan Limits.
''' </summary>
''' -----------------------------------------------------------------------------
Public NotInheritable Class PlanLimitCollection
    Inherits SOLTAVIK.Base.HelmObjectList(Of PlanLimit)
    Private Const ClassName As String = "PlanLimitCollection"

#Region " PROPERTIES "

#Region " INDEXERS "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get a specific Plan Limit from the collection by its index (value).
    ''' </summary>
    ''' <value>The index of the Plan Limit to retrieve.</value>
    ''' -----------------------------------------------------------------------------
    Public Overloads ReadOnly Property Item(ByVal Index As Integer) As PlanLimit
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get a specific Plan Limit from the collection by its Key.
    ''' The Key is a combination of the Limit Name, the Provider Guid, the Provider Type Code, the Online Service Type Code and the Plan Id.
    ''' </summary>
    ''' <value>The Key of the Plan Limit to retrieve.</value>
    ''' -----------------------------------------------------------------------------
    Public Overloads ReadOnly Property Entry(ByVal LimitName As String, ByVal ProviderGuid As Guid, ByVal ProviderTypeCode As Integer, ByVal OnlineServiceTypeCode As Integer, ByVal PlanId As Integer, ByVal PlanTemplateId As Integer) As PlanLimit
        Get

            Dim oPlanLimit As PlanLimit = Nothing
            Dim oResult As SOLTAVIK.Helm.Response.Result = Nothing

            Try
                ' The lookup key leaves out PlanTemplateId, so calls that differ only in
                ' template share one cached entry. Whichever template loaded it first wins.
                If Not Contains(LimitName, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, PlanId, oPlanLimit) Then
                    Log.Debug(AssemblyName, ClassName, "Entry", String.Format("Plan Limit (Name: {0}, Plan Id: {1}, PlanTemplateId: {2} ProviderGuid: {3}, ProviderTypeCode: {4}, OnlineServiceTypeCode: {5}) is not in the collection. Attempting to retrieve the Plan Limit from the database.", LimitName, PlanId, PlanTemplateId, ProviderGuid.ToString().ToUpper, ProviderTypeCode, OnlineServiceTypeCode))

                    'These are automatic initialised
                    oResult = PlanLimitEngine.GetLimit(LimitName, PlanId, PlanTemplateId, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, oPlanLimit)

                    ' The loaded limit is kept in the collection only when the result's Status
                    ' is False and a limit came back. Otherwise the value from GetLimit is
                    ' still returned but not stored, so the next call goes to the database
                    ' again.
                    If oResult.Status = False AndAlso Not oPlanLimit Is Nothing Then
                        Me.Add(oPlanLimit)
                    End If
                End If
            Catch ex As System.Exception
                ' Exceptions are logged and swallowed, so callers get whatever oPlanLimit held
                ' at the time, which may be Nothing. They never see the exception.
                Log.Error(AssemblyName, ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Plan Limit from the collection.", ex.Message))
            End Try

            ' This may be Nothing when the limit is neither in the collection nor loadable, so
            ' callers must check before use.
            Return oPlanLimit
        End Get
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get a specific Plan Limit from the collection by its Key.
    ''' </summary>
    ''' <value>The Key of the Plan Limit to retrieve.</value>
    ''' -----------------------------------------------------------------------------
    Public Overloads ReadOnly Property Entry(ByVal Key As String) As PlanLimit
        Get
            ' The key must use the form built in Contains, such as
            ' "Name|GUID|type|service|plan", or no entry will match.
            Return MyBase.Entry(Key)
        End Get
    End Property

#End Region

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Only the initialised limits.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public ReadOnly Property Initialised() As PlanLimitCollection
        Get
            Dim oFilter As New SOLTAVIK.Base.HelmCollectionFilter
            Dim oReturnValue As New PlanLimitCollection

            'Value <> 0
            Dim oFilterCriteria As SOLTAVIK.Base.HelmCollectionFilterCriteria = Nothing

            ' Criteria values are passed as strings. The Value test is chained with Or to
            ' IsUnlimited, so an unlimited limit whose Value is 0 is still included.
            oFilterCriteria = New SOLTAVIK.Base.HelmCollectionFilterCriteria("Value", SOLTAVIK.Base.FilterOperators.NotEqual, "0")
            'Or Unlimited
            oFilterCriteria.AddCriteria(New SOLTAVIK.Base.HelmCollectionFilterCriteria("IsUnlimited", SOLTAVIK.Base.FilterOperators.Equal, Boolean.TrueString), SOLTAVIK.Base.FilterAssociationEnum.Or)
            'Add to the collection
            oFilter.Criteria.Add(oFilterCriteria)

            ' The matches go into a new collection, so an empty collection comes back rather
            ' than Nothing when nothing matches.
            Filter(oFilter, oReturnValue)

            Return oReturnValue
        End Get
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Only Plan Limits of a specific provider type.
    ''' </summary>
    ''' <value>The provider type.</value>
    ''' -----------------------------------------------------------------------------
    Public ReadOnly Property ProviderType(ByVal Type As Integer) As PlanLimitCollection
        Get
            Dim oFilter As New SOLTAVIK.Base.HelmCollectionFilter
            Dim oReturnValue As New PlanLimitCollection

            ' The code is compared in its string form, through Type.ToString.
            oFilter.Criteria.Add(New SOLTAVIK.Base.HelmCollectionFilterCriteria("ProviderType.Code", SOLTAVIK.Base.FilterOperators.Equal, Type.ToString))

            Filter(oFilter, oReturnValue)

            Return oReturnValue
        End Get
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Only Plan Limits of the System type.	
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public ReadOnly Property SystemType() As PlanLimitCollection
        Get
            Dim oFilter As New SOLTAVIK.Base.HelmCollectionFilter
            Dim oReturnValue As New PlanLimitCollection

            oFilter.Criteria.Add(New SOLTAVIK.Base.HelmCollectionFilterCriteria("IsSystem", SOLTAVIK.Base.FilterOperators.Equal, Boolean.TrueString))
            ' This is added as a second, separate criterion rather than chained with Or as in
            ' Initialised.
            oFilter.Criteria.Add(New SOLTAVIK.Base.HelmCollectionFilterCriteria("OnlineServiceType.Code", SOLTAVIK.Base.FilterOperators.Equal, "0"))

            Filter(oFilter, oReturnValue)

            Return oReturnValue
        End Get
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Only Plan Limits for a specific Online Service Type.
    ''' </summary>
    ''' <value>The Online Service Type.</value>
    ''' -----------------------------------------------------------------------------
    Public ReadOnly Property OnlineServiceType(ByVal Type As Integer, ByVal IsSystem As Boolean) As PlanLimitCollection
        Get
            Dim oFilter As New SOLTAVIK.Base.HelmCollectionFilter
            Dim oReturnValue As New PlanLimitCollection

            oFilter.Criteria.Add(New SOLTAVIK.Base.HelmCollectionFilterCriteria("OnlineServiceType.Code", SOLTAVIK.Base.FilterOperators.Equal, Type.ToString))
            ' Boolean.ToString gives "True" or "False", the same form as Boolean.TrueString
            ' used in the other filters.
            oFilter.Criteria.Add(New SOLTAVIK.Base.HelmCollectionFilterCriteria("IsSystem", SOLTAVIK.Base.FilterOperators.Equal, IsSystem.ToString))

            Filter(oFilter, oReturnValue)

            Return oReturnValue
        End Get
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' The total usage of all the limits.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Friend ReadOnly Property TotalUsage() As Long
        Get
            Dim oReturn As Long = 0
            Dim oPlanLimit As PlanLimit

            For Each oPlanLimit In Me
                ' An empty collection totals 0. Visual Basic checks integer overflow by
                ' default, so a sum beyond Long.MaxValue throws rather than wrapping.
                oReturn += oPlanLimit.Usage
            Next

            Return oReturn
        End Get
    End Property

#End Region


#Region " FUNCTIONS "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Check if a Plan Limit is contained withint the collection by its Key.
    ''' The Key is a combination of the Limit Name, the Provider Guid, the Provider Type Code, the Online Service Type Code and the Plan Id.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Function Contains(ByVal LimitName As String, ByVal ProviderGuid As Guid, ByVal ProviderTypeCode As Integer, ByVal OnlineServiceTypeCode As Integer, ByVal PlanId As Integer, ByRef PlanLimitRef As PlanLimit) As Boolean
        ' The Guid is upper-cased so the key does not depend on Guid string casing. For
        ' example, name "Disk", provider type 2, service type 0 and plan 7 give "Disk|<GUID in
        ' upper case>|2|0|7". The base Contains sets PlanLimitRef to the match it finds.
        Return MyBase.Contains(LimitName & "|" & ProviderGuid.ToString.ToUpper & "|" & ProviderTypeCode & "|" & OnlineServiceTypeCode & "|" & PlanId, PlanLimitRef)
    End Function

#End Region

#Region " CONSTRUCTOR "
    Public Sub New()
        MyBase.New()

        'Log the event
        Log.Debug(AssemblyName, ClassName, "Constructor", "Creating a new object instance.")
    End Sub
#End Region

End Class
