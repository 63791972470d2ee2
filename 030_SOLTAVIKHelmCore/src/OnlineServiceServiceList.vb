' A typed list of online service services, with lookups by service id, by composite key and by
' provider guid. It also offers two derived views: a filtered sublist of the services that require
' an IP address and a flattened list of all their extensions. Each derived property builds a new
' list on every read.
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Base
''' <summary>
''' A List of OnlineServiceService objects.
''' </summary>
Public NotInheritable Class OnlineServiceServiceList
    Inherits HelmObjectList(Of OnlineServiceService)
    Private Const CLASS_NAME As String = "OnlineServiceServiceList"
    ''' <summary>
    ''' Returns a list of services that require an IP address.
    ''' </summary>
    ''' <value>An OnlineServiceServiceList object including all Online Service Services that require an IP address.</value>
    Public ReadOnly Property IsIpRequired() As OnlineServiceServiceList
        Get
            ' The criterion compares IsIpRequired against Boolean.TrueString, and Filter writes
            ' the matches into newList.
            Dim newList As New OnlineServiceServiceList
            Dim filter As New HelmCollectionFilter
            filter.Criteria.Add(New HelmCollectionFilterCriteria("IsIpRequired", FilterOperators.EqualTo, Boolean.TrueString))
            Me.Filter(filter, newList)
            Return newList
        End Get
    End Property
    Public ReadOnly Property Extensions() As OnlineServiceServiceExtensionList
        Get
            Dim extensionList As New OnlineServiceServiceExtensionList
            ' Extensions are appended service by service in list order, with no duplicate check.
            For Each oss As OnlineServiceService In Me
                For Each ext As OnlineServiceServiceExtension In oss.Extensions
                    extensionList.Add(ext)
                Next
            Next
            Return extensionList
        End Get
    End Property
    ''' <summary>
    ''' Returns the first item with this ServiceId in list order; the reference argument is left as
    ''' passed when none matches.
    ''' </summary>
    Public Overloads Function Contains(ByVal ServiceId As Integer, ByRef OnlineServiceServiceRef As OnlineServiceService) As Boolean
        Contains = False
        For Each item As OnlineServiceService In Me
            If item.ServiceId = ServiceId Then
                OnlineServiceServiceRef = item
                Contains = True
                Exit For
            End If
        Next
    End Function
    Public Overloads Function Contains(ByVal OnlineServiceId As Integer, ByVal ServiceId As Integer, ByRef OnlineServiceServiceRef As OnlineServiceService) As Boolean
        ' Looks up the key "OnlineServiceId|ServiceId", e.g. 7 and 12 give "7|12".
        Contains = Me.Contains(OnlineServiceId & "|" & ServiceId, OnlineServiceServiceRef)
    End Function
    Public Overloads Function Contains(ByVal ProviderGuid As Guid, ByRef OnlineServiceServiceRef As OnlineServiceService) As Boolean
        Contains = False
        For Each item As OnlineServiceService In Me
            ' CompareTo returns 0 only for equal guids; the first match in list order wins and a
            ' miss leaves the reference argument as passed.
            If item.ProviderGuid.CompareTo(ProviderGuid) = 0 Then
                OnlineServiceServiceRef = item
                Contains = True
                Exit For
            End If
        Next
    End Function
End Class
