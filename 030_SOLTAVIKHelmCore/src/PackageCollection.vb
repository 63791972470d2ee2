' Holds a list of Package objects that the base class can look up by package id as a string. Entry
' is the lazy-loading path: it checks the list first, then asks PackageEngine for the package and
' caches it on success. The other members scan every package to collect extra features and
' matching limits, pick shared packages through the base Filter, or test whether a package name is
' present.
Option Strict On
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Base
Imports System.Globalization
Imports SOLTAVIK.Helm.Core.BusinessTransaction
Imports SOLTAVIK.Helm.Diagnostics
Imports Result = SOLTAVIK.Helm.Response.Result

#Region " PackageCollection Class "

''' <summary>
''' PackageCollection Class
''' </summary>
''' <remarks>This class inherits from HelmObjectList Class</remarks>
Public NotInheritable Class PackageCollection
	Inherits HelmObjectList(Of Package)

       Private Const ClassName As String = "PackageCollection"

       ''' <summary>
       ''' Friend, so only code in the same assembly can create a collection.
       ''' </summary>
       Friend Sub New()
           MyBase.New()
           Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
       End Sub

       Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) As Package
           Get
               ' Indexes through the List(Of Package) indexer, so an index outside 0 to Count-1
               ' throws ArgumentOutOfRangeException.
               Return DirectCast(Me, List(Of Package))(Index)
           End Get
       End Property

       Public ReadOnly Property Entry(ByVal PackageId As Integer) As Package
           Get
               Dim oPackage As Package = Nothing
               Dim oResponse As Result = Nothing
               Try
                   ' Contains sets oPackage through its ByRef argument when the id is found, so a
                   ' package already in the list is returned without a database call.
                   If Not Me.Contains(PackageId, oPackage) Then
                       Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Package Id {0} is not in the collection. Attempting to retrieve the Package from the database.", PackageId))
                       oResponse = PackageEngine.GetPackage(PackageId, oPackage)
                       ' A package is cached only when the status is Success and a package came
                       ' back, so a failed fetch is tried again on the next call.
                       If oResponse.Status = Response.ResponseStatus.Success AndAlso (Not oPackage Is Nothing) Then
                           Me.Add(oPackage)
                       End If
                   End If
               Catch ex As Exception
                   ' The exception is logged and not rethrown; the caller gets whatever oPackage
                   ' held at that point, which may be Nothing.
                   Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Package from the collection.", ex.Message))
               End Try
               Return oPackage
           End Get
       End Property


       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' Extra features of the packages
       ''' </summary>
       ''' <value></value>
       ''' <remarks>Return a collection of extra features from the Package collection</remarks>
       ''' -----------------------------------------------------------------------------
       Friend ReadOnly Property ExtraFeatures() As PackageExtraFeatureCollection
           Get
               ' Builds a new collection on each call, in package order. A feature object shared
               ' by two packages is added twice.
               Dim PEFC As New PackageExtraFeatureCollection
               For Each oPkg As Package In Me
                   For Each oPEF As PackageExtraFeature In oPkg.ExtraFeatures
                       PEFC.Add(oPEF)
                   Next
               Next
               Return PEFC
           End Get

       End Property

       Public Shadows Function Contains(ByVal PackageId As Integer, ByRef PackageRef As Package) As Boolean
           ' Converts the id to a string because the base lookup is keyed by strings.
           Contains = MyBase.Contains(PackageId.ToString, PackageRef)
       End Function

       Friend Function GetLimits(ByVal Name As String, ByVal ProviderGuid As System.Guid, ByVal ProviderTypeCode As Integer) As PackageLimitCollection
           Dim plc As New PackageLimitCollection()
           For Each p As Package In Me
               For Each pl As PackageLimit In p.GetLimits
                   ' The name is compared without case using the invariant culture. The provider
                   ' Guid and provider type code must match exactly.
                   If (String.Compare(pl.Name, Name, True, CultureInfo.InvariantCulture) = 0 AndAlso _
                       pl.ProviderGuid.CompareTo(ProviderGuid) = 0 AndAlso _
                       pl.ProviderType.Code = ProviderTypeCode) Then
                       plc.Add(pl)
                       ' Stops at the first matching limit in each package, so the result has at
                       ' most one limit per package. For example, three packages with one match
                       ' each give three entries.
                       Exit For
                   End If
               Next
           Next
           Return plc
       End Function

       Friend Function GetShared(ByVal AccountId As Integer, ByVal PlanTemplateId As Integer) As PackageCollection
           Dim oFilter As HelmCollectionFilter = New HelmCollectionFilter
           Dim sharedCollection As New PackageCollection
           ' The base Filter copies into sharedCollection only the packages that meet all three
           ' criteria: shared, owned by the account and tied to the plan template.
           oFilter.Criteria.Add(New HelmCollectionFilterCriteria("IsShared", FilterOperators.Equals, Boolean.TrueString))
           oFilter.Criteria.Add(New HelmCollectionFilterCriteria("AccountId", FilterOperators.Equals, AccountId.ToString))
           oFilter.Criteria.Add(New HelmCollectionFilterCriteria("ParentPlan.TemplateId", FilterOperators.Equals, PlanTemplateId.ToString))
           Me.Filter(oFilter, sharedCollection)
           Return sharedCollection
       End Function
       Public Function ContainsName(ByVal Name As String) As Boolean
           ' Passing -1 turns off the account check.
           Return ContainsName(Name, -1)
       End Function

       Public Function ContainsName(ByVal Name As String, ByVal AccountId As Integer) As Boolean
           ContainsName = False
           For Each p As Package In Me
               If (String.Compare(p.Name, Name, True, CultureInfo.InvariantCulture) = 0) Then
                   ' Any negative AccountId skips the account test. AccountId 0 matches only
                   ' packages whose parent account id is 0.
                   If (AccountId > -1) Then
                       If (p.ParentAccount.AccountId = AccountId) Then
                           ContainsName = True
                           Exit For
                       End If
                   Else
                       ContainsName = True
                       Exit For
                   End If
               End If
           Next
       End Function


   End Class

#End Region
