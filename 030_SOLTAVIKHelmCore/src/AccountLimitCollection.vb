' Holds an account's plan limits and hands out filtered views of them. Each filtered property
' builds a HelmCollectionFilter from text criteria and passes it, with a new empty
' PlanLimitCollection as the target, to the inherited Filter. That new collection is what gets
' returned, so callers get a separate list rather than this one. Two more properties walk the list
' to gather the distinct online service types and provider types in use. Contains looks a limit up
' by a composite text key.
Imports System
Imports System.Collections.Generic

Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics

Public NotInheritable Class AccountLimitCollection
    Inherits HelmObjectList(Of PlanLimit)
    Private Const ClassName As String = "AccountLimitCollection"

#Region " Constructors "
    Public Sub New()
        MyBase.New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub
#End Region

#Region " Properties "
    ''' <summary>
    ''' Positional access is passed straight to the inherited Item, with no range check of its own.
    ''' </summary>
    Default Public ReadOnly Property Entry(ByVal Index As Integer) As PlanLimit
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Keeps limits that are actually set: a Value above zero, or IsUnlimited true. The IsUnlimited
    ''' criterion is chained onto the Value criterion with Or, and the pair goes into the filter as
    ''' one group. Criteria take their value as text, so the Boolean is written as
    ''' Boolean.TrueString.
    ''' </summary>
    Public ReadOnly Property Initialised() As PlanLimitCollection
        Get
            Dim PlanLimitFilter As New HelmCollectionFilter
            Dim CriteriaGroup As HelmCollectionFilterCriteria
            Dim PlanLimitListObj As New PlanLimitCollection

            CriteriaGroup = Nothing
            CriteriaGroup = New HelmCollectionFilterCriteria("Value", FilterOperators.GreaterThan, "0")

            CriteriaGroup.AddCriteria(New HelmCollectionFilterCriteria("IsUnlimited", FilterOperators.EqualTo, Boolean.TrueString), FilterAssociationEnum.Or)

            PlanLimitFilter.Criteria.Add(CriteriaGroup)
            Filter(PlanLimitFilter, PlanLimitListObj)

            Return PlanLimitListObj
        End Get
    End Property

    ''' <summary>
    ''' Selects limits whose provider type code equals Type. The integer is turned into text because
    ''' criteria take their value as text, so Type 3 becomes "3".
    ''' </summary>
    Public ReadOnly Property ProviderType(ByVal Type As Integer) As PlanLimitCollection
        Get
            Dim PlanLimitFilter As New HelmCollectionFilter
            Dim PlanLimitListObj As New PlanLimitCollection

            PlanLimitFilter.Criteria.Add(New HelmCollectionFilterCriteria("ProviderType.Code", FilterOperators.EqualTo, Type.ToString))
            Filter(PlanLimitFilter, PlanLimitListObj)

            Return PlanLimitListObj
        End Get
    End Property

    ''' <summary>
    ''' Selects system limits with online service type code 0, meaning not tied to a service. The
    ''' two criteria are added as separate entries in the filter's list, not grouped with Or as in
    ''' Initialised.
    ''' </summary>
    Public ReadOnly Property SystemType() As PlanLimitCollection
        Get
            Dim PlanLimitFilter As New HelmCollectionFilter
            Dim PlanLimitListObj As New PlanLimitCollection

            PlanLimitFilter.Criteria.Add(New HelmCollectionFilterCriteria("IsSystem", FilterOperators.EqualTo, Boolean.TrueString))
            PlanLimitFilter.Criteria.Add(New HelmCollectionFilterCriteria("OnlineServiceType.Code", FilterOperators.EqualTo, "0"))

            Filter(PlanLimitFilter, PlanLimitListObj)

            Return PlanLimitListObj
        End Get
    End Property

    ''' <summary>
    ''' Uses the same pattern, with both the service type code and the system flag supplied by the
    ''' caller. IsSystem.ToString yields "True" or "False", the same form as Boolean.TrueString used
    ''' elsewhere.
    ''' </summary>
    Public ReadOnly Property OnlineServiceType(ByVal Type As Integer, ByVal IsSystem As Boolean) As PlanLimitCollection
        Get
            Dim PlanLimitFilter As New HelmCollectionFilter
            Dim PlanLimitListObj As New PlanLimitCollection

            PlanLimitFilter.Criteria.Add(New HelmCollectionFilterCriteria("OnlineServiceType.Code", FilterOperators.EqualTo, Type.ToString))
            PlanLimitFilter.Criteria.Add(New HelmCollectionFilterCriteria("IsSystem", FilterOperators.EqualTo, IsSystem.ToString))
            Filter(PlanLimitFilter, PlanLimitListObj)

            Return PlanLimitListObj
        End Get
    End Property

    ''' <summary>
    ''' Collects each distinct online service type in order of first appearance, skipping code 0.
    ''' Duplicates are found by comparing codes in a linear scan of the list built so far, and the
    ''' first limit's object is the one kept. For limits with codes 3, 0, 3, 5, the result holds the
    ''' types for 3 and 5.
    ''' </summary>
    Public ReadOnly Property OnlineServiceTypes() As List(Of OnlineServiceType)
        Get
            Dim ServiceTypesList As New List(Of OnlineServiceType)
            Dim ExsitsFlag As Boolean = False

            For Each limit As PlanLimit In Me
                ' The flag is reset for every limit so that a match found for an earlier limit
                ' does not suppress the next one.
                ExsitsFlag = False

                If limit.OnlineServiceType.Code <> 0 Then

                    For Each seriveType As OnlineServiceType In ServiceTypesList
                        If seriveType.Code = limit.OnlineServiceType.Code Then
                            ExsitsFlag = True
                            Exit For
                        End If
                    Next

                    If Not ExsitsFlag Then
                        ServiceTypesList.Add(limit.OnlineServiceType)
                    End If
                End If
            Next

            Return ServiceTypesList
        End Get
    End Property

    ''' <summary>
    ''' Runs the same distinct-by-code walk as OnlineServiceTypes over provider types. Code 0 is
    ''' skipped and first appearances are kept in order.
    ''' </summary>
    Public ReadOnly Property ProviderTypes() As List(Of ProviderType)
        Get
            Dim providerTypesList As New List(Of ProviderType)
            Dim ExsitsFlag As Boolean = False

            For Each limit As PlanLimit In Me
                ExsitsFlag = False

                If limit.ProviderType.Code <> 0 Then

                    For Each providerType As ProviderType In providerTypesList
                        If providerType.Code = limit.ProviderType.Code Then
                            ExsitsFlag = True
                            Exit For
                        End If
                    Next

                    If Not ExsitsFlag Then
                        providerTypesList.Add(limit.ProviderType)
                    End If
                End If
            Next

            Return providerTypesList
        End Get
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' Builds the key LimitName|GUID|ProviderTypeCode, so name Disk and provider type 2 give
    ''' "Disk|&lt;GUID in upper case&gt;|2". Guid.ToString yields lower-case hex, so the key uses
    ''' the upper-cased form. The found limit comes back through PlanLimitRef.
    ''' </summary>
    Public Overloads Function Contains(ByVal LimitName As String, ByVal ProviderGuid As Guid, ByVal ProviderTypeCode As Integer, ByRef PlanLimitRef As PlanLimit) As Boolean
        Return MyBase.Contains(LimitName & "|" & ProviderGuid.ToString.ToUpper & "|" & ProviderTypeCode, PlanLimitRef)
    End Function
#End Region

End Class
