Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

''' <summary>
''' Abstract Resource subtype. Resource.Save and Resource.Delete act only when the runtime type
''' is exactly Resource, so for any subclass they return just the base-class result. Each
''' subclass must report whether bandwidth and disk space are collected.
''' </summary>
Public MustInherit Class AssignedResource
    Inherits Resource
    
#Region " Class Constants "

    Private Const CLASS_NAME As String = "AssignedResource"

#End Region

#Region " Constructors "

    Friend Sub New(ByVal ResourceId As Integer, _
        ByVal ResourceName As String, _
        ByVal ProviderGuid As Guid, _
        ByVal ProviderTypeCode As Integer, _
        ByVal OnlineServiceTypeCode As Integer, _
        ByVal Distribution As DistributionTypeEnum, _
        ByVal DistributedToPrimaryResouce As Boolean, _
        ByVal IsInUse As Boolean, _
        ByVal CreationDate As DateTime, _
        ByVal LastModifiedDate As DateTime)

        ' All state is held by Resource, and a ResourceId of -1 marks the object as new there.
        MyBase.New(ResourceId, ResourceName, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, Distribution, DistributedToPrimaryResouce, IsInUse, CreationDate, LastModifiedDate)

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")

    End Sub

#End Region

#Region " Public Properties "

#Region "Limits"
    ''' <summary>
    ''' Retrieves a boolean value indicating whether a Resource is limited by Dataplan or not.
    ''' A value of true indicates the Resource is limited, a value of false indicates it is not.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	13/03/2006	Created
    ''' </history>
    Public Property Limits() As Boolean
        Get

        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property

#End Region

#End Region

#Region "abstract modifiers"

    Public MustOverride Property IsBandwidthCollected() As Boolean
    Public MustOverride Property IsDiskspaceCollected() As Boolean

#End Region

End Class
