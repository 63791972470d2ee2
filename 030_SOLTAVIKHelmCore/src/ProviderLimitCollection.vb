Option Explicit On

Imports SOLTAVIK.Helm.Diagnostics

''' <summary>
''' A limit bound to one provider method, together with the action to take for it.
''' </summary>
Public Class ProviderLimit
    Inherits Limit

    Private Const CLASS_NAME As String = "ProviderLimit"

    Private _providerMethod As String
    Private _action As SOLTAVIK.Base.Enumerators.LimitActionType

    ''' <summary>
    ''' Constructor.
    ''' </summary>
    Friend Sub New(ByVal LimitName As String, _
      ByVal LimitFriendlyName As String, _
      ByVal LimitDataType As SOLTAVIK.Base.Enumerators.DataTypeEnum, _
      ByVal ProviderGuid As System.Guid, _
      ByVal ProviderTypeCode As Integer, _
      ByVal OnlineServiceTypeCode As Integer, _
      ByVal ProviderMethodName As String, _
      ByVal LimitAction As SOLTAVIK.Base.Enumerators.LimitActionType, _
      ByVal CreationDate As Date, _
      ByVal LastModifiedDate As Date)
        MyBase.New(LimitName, LimitFriendlyName, LimitDataType, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, CreationDate, LastModifiedDate)
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")

        _providerMethod = ProviderMethodName
        _action = LimitAction
    End Sub

    Public ReadOnly Property Method() As String
        Get
            Return _providerMethod
        End Get
    End Property

    ''' <summary>
    ''' Returns the ProviderLimitAction for this limit.
    ''' </summary>
    Public ReadOnly Property Action() As SOLTAVIK.Base.Enumerators.LimitActionType
        Get
            Return _action
        End Get
    End Property

    ''' <summary>
    ''' Appending the method keeps the same limit on different methods as separate entries in a
    ''' collection. Contains below builds its lookup key in this same shape, so a change here
    ''' must be made there too.
    ''' </summary>
    ReadOnly Overrides Property Key() As String
        Get
            Return MyBase.Key & "|" & Method
        End Get
    End Property
End Class

''' <summary>
''' Limits are keyed by Key. The filtering properties return new subsets rather than views.
''' </summary>
Public NotInheritable Class ProviderLimitCollection
    Inherits SOLTAVIK.Base.HelmObjectList(Of ProviderLimit)

    Private Const ClassName As String = "ProviderLimitCollection"

    ''' <summary>
    ''' Default constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

    Default Public ReadOnly Overloads Property Item(ByVal Index As Integer) As ProviderLimit
        Get
            Return MyBase.Item(Index)
        End Get
    End Property


    ''' <summary>
    ''' Returns all the limits for a method in a ProviderLimitCollection.
    ''' </summary>
    ''' <returns>A collection containing all the limits for a method.</returns>
    ReadOnly Property MethodLimits(ByVal MethodName As String) As ProviderLimitCollection
        Get
            ' Each read builds a fresh collection. The source is not changed, and later edits
            ' to it do not show up in the result.
            Dim Filter As New SOLTAVIK.Base.HelmCollectionFilter
            Dim tempCollection As ProviderLimitCollection

            tempCollection = New ProviderLimitCollection

            Filter.Criteria.Add(New SOLTAVIK.Base.HelmCollectionFilterCriteria("Method", SOLTAVIK.Base.FilterOperators.EqualTo, MethodName))
            Me.Filter(Filter, tempCollection)

            Return tempCollection
        End Get
    End Property

    ''' <summary>
    ''' Returns the subset of limits that are configured to generate a "Add" limit.
    ''' </summary>
    ''' <returns>A collection containing all the limits that generate an add.</returns>
    ReadOnly Property AddAction() As ProviderLimitCollection
        Get
            Dim Filter As New SOLTAVIK.Base.HelmCollectionFilter
            Dim tempCollection As ProviderLimitCollection

            tempCollection = New ProviderLimitCollection

            ' The action is compared by its Byte value, not by the enum member.
            Filter.Criteria.Add(New SOLTAVIK.Base.HelmCollectionFilterCriteria("Action", SOLTAVIK.Base.FilterOperators.EqualTo, CByte(SOLTAVIK.Base.Enumerators.LimitActionType.AddData)))
            Me.Filter(Filter, tempCollection)

            Return tempCollection
        End Get
    End Property


    ''' <summary>
    ''' Returns the subset of limits that are configured to PassThrough to the HSP.
    ''' </summary>
    ''' <returns>A collection containing all the limits that pass through to the HSP.</returns>
    ReadOnly Property PassThroughAction() As ProviderLimitCollection
        Get
            Dim Filter As New SOLTAVIK.Base.HelmCollectionFilter
            Dim tempCollection As ProviderLimitCollection

            tempCollection = New ProviderLimitCollection

            ' Same filter as AddAction, but selecting PassThroughToHsp.
            Filter.Criteria.Add(New SOLTAVIK.Base.HelmCollectionFilterCriteria("Action", SOLTAVIK.Base.FilterOperators.EqualTo, CByte(SOLTAVIK.Base.Enumerators.LimitActionType.PassThroughToHsp)))
            Me.Filter(Filter, tempCollection)

            Return tempCollection
        End Get
    End Property

    ''' <summary>
    ''' Checks to see if a ProviderLimit exists in the collection.
    ''' </summary>
    ''' <returns>Boolean</returns>
    Overloads Function Contains(ByVal LimitName As String, ByVal ProviderGuid As System.Guid, ByVal ProviderTypeCode As Integer, ByVal OnlineServiceTypeCode As Integer, ByVal ProviderMethod As String, ByRef ProviderLimitRef As ProviderLimit) As Boolean
        ' The key is LimitName|GUID|TypeCode|ServiceTypeCode|Method with the GUID upper-cased,
        ' e.g. "Disk|<GUID>|3|7|Create". It finds an entry only when this text equals that
        ' entry's Key exactly.
        Return Contains(LimitName & "|" & ProviderGuid.ToString.ToUpper() & "|" & ProviderTypeCode & "|" & OnlineServiceTypeCode & "|" & ProviderMethod, ProviderLimitRef)
    End Function
End Class
