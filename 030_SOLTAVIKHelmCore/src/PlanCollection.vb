' Holds a list of Plan objects with lookups by id, by name and by limit. Entry first searches the
' list and, on a miss, asks PlanEngine.GetPlan and keeps a successful result here, so later calls
' for that id are answered from memory. Name lookups either run a HelmCollectionFilter into a
' throwaway collection or scan the list case-insensitively. GetLimits walks every plan and
' collects matching limits.
Option Strict On
Option Explicit On

Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics


Public NotInheritable Class PlanCollection : Inherits HelmObjectList(Of Plan)
    Private Const ClassName As String = "PlanCollection"

#Region "Construction"
    Public Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub
#End Region

    Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As Plan
        Get
            ' Casting to List(Of Plan) uses the list's own indexer, so an index outside 0 to
            ' Count-1 throws there.
            Return DirectCast(Me, List(Of Plan))(Index)
        End Get
    End Property

    '*************************************************************
    Public ReadOnly Property Entry(ByVal PlanId As Integer) As Plan
        Get
            Dim myPlan As Plan = Nothing

            Dim myResult As Result = Nothing

            Try
                ' Contains fills myPlan when the id is already held.
                If Not Me.Contains(PlanId, myPlan) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Plan Id {0} is not in the collection. Attempting to retrieve the Plan from the database.", PlanId))

                    myResult = PlanEngine.GetPlan(PlanId, myPlan)

                    ' Only successful, non-null results are cached, so a failed id is fetched
                    ' again on every call.
                    If myResult.Status = ResponseStatus.Success AndAlso Not myPlan Is Nothing Then Me.Add(myPlan)
                End If
            Catch ex As Exception
                ' The exception is logged and swallowed, so the caller gets whatever myPlan holds
                ' at that point.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Plan Id {1} from the collection.", ex.Message, PlanId))
            End Try

            Return myPlan
        End Get
    End Property

    Public Overloads Function Contains(ByVal PlanId As Integer, ByRef PlanRef As Plan) As Boolean
        ' The base collection is keyed by the id's text, so 42 is looked up as "42".
        Return MyBase.Contains(PlanId.ToString, PlanRef)
    End Function

    Public Function ContainsName(ByVal Name As String) As Boolean
        Dim myFilter As New HelmCollectionFilter
        Dim myList As New PlanCollection
        myFilter.Criteria.Add(New HelmCollectionFilterCriteria("Name", FilterOperators.IsEqualTo, Name))
        ' Only the number of matches copied into myList matters here.
        Me.Filter(myFilter, myList)
        Return (myList.Count > 0)
    End Function

    Public Function ContainsName(ByVal Name As String, ByRef PlanRef As Plan) As Boolean
        Dim myPlan As Plan
        ContainsName = False
        For Each myPlan In Me
            ' The first case-insensitive match is returned, and PlanRef is left unchanged when
            ' nothing matches.
            If String.Compare(myPlan.Name, Name, True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                ContainsName = True
                PlanRef = myPlan
                Exit Function
            End If
        Next
    End Function

#Region "Business Methods"
    Friend Function GetLimits(ByVal Name As String, ByVal ProviderGuid As Guid, ByVal ProviderTypeCode As Integer) As PlanLimitCollection
        Dim myLimits As New PlanLimitCollection
        For Each myPlan As Plan In Me
            For Each myLimit As PlanLimit In myPlan.GetLimits()
                If String.Compare(myLimit.Name, Name, True, System.Globalization.CultureInfo.InvariantCulture) = 0 AndAlso myLimit.ProviderGuid.CompareTo(ProviderGuid) = 0 AndAlso myLimit.ProviderType.Code = ProviderTypeCode Then
                    myLimits.Add(myLimit)
                    ' Exit For leaves only the inner loop, so each plan adds at most one limit.
                    ' Three plans with one match each give three limits.
                    Exit For
                End If
            Next
        Next
        Return myLimits
    End Function
#End Region
End Class
