Imports SOLTAVIK.Base
Imports SOLTAVIK.Base.Exceptions
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Diagnostics

''' <summary>
'''   Represents the collection which contains the Limit objects.
''' </summary>
Public NotInheritable Class ServiceLimitCollection

    Inherits HelmObjectList(Of ServiceLimit)

#Region "Member Variables"

    Private Const ClassName As String = "ServiceLimitCollection"

#End Region

#Region "Class Interface"

    ''' <summary>
    ''' Positional access that returns the item typed as ServiceLimit.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As ServiceLimit
        Get
            Return MyBase.Item(Index)
        End Get
    End Property


#End Region

#Region "Member Procedures"

    Friend Sub New()
        MyBase.New()

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

    End Sub

    ''' <summary>
    '''   Gets the <see cref="ServiceLimit">ServiceLimit</see> object identified by the passed Service object, Limit Name and Method Name.
    ''' </summary>
    ''' <param name="LimitName">The name of the Limit.</param>
    ''' <param name="MethodName">The name of the Service Method.</param>
    ''' <param name="ServiceObj">The Service to which the Limit is applied.</param>
    ''' <returns>
    '''   A <see cref="ServiceLimit">ServiceLimit</see> object if it is present in the collection or could be retrieved from the database;
    '''   otherwise Nothing.
    ''' </returns>
    Public Overloads ReadOnly Property Entry(ByVal LimitName As String, ByVal MethodName As String, ByVal ServiceObj As ServiceBase) As ServiceLimit
        Get

            Const clsMethodName As String = "Entry"

            Dim returnValue As ServiceLimit = Nothing
            Dim curResponse As Result = Nothing

            Try

                ' A Nothing ServiceObj throws here. The exception is caught below and the
                ' property returns Nothing.
                If Not Me.Contains(LimitName, ServiceObj.ProviderGuid, ServiceObj.ProviderTypeCode, ServiceObj.OnlineServiceType.Code, MethodName, ServiceObj.ServiceId, returnValue) Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, clsMethodName, String.Format("Service Limit (LimitName: {0}, ServiceId: {1}, MethodName: {2}) is not in the collection. Attempting to retrieve the Service Limit from the database.", LimitName, ServiceObj.ServiceId, MethodName))

                    ' On a miss the limit is loaded from the database and cached, so later
                    ' lookups for the same key are served from the collection.
                    curResponse = ServiceLimitEngine.GetLimit(LimitName, ServiceObj, MethodName, returnValue)

                    ' Only a successful, non-Nothing result is cached. Both conditions are
                    ' evaluated because And does not short-circuit.
                    If curResponse.Status = ResponseStatus.Success And Not returnValue Is Nothing Then Me.Add(returnValue)

                End If

            Catch ex As Exception
                ' Exceptions are logged and not rethrown. The caller only sees whatever
                ' returnValue holds, normally Nothing.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, clsMethodName, String.Format("The exception {0} occurred while attempting to retrieve the Service Limit from the collection.", ex.Message))
            End Try

            Return returnValue

        End Get
    End Property

    ''' <summary>
    ''' Returns a fresh collection filled by Filter with the limits whose Method equals
    ''' MethodName.
    ''' </summary>
    Public ReadOnly Property MethodLimits(ByVal MethodName As String) As ServiceLimitCollection
        Get

            Dim filter As New HelmCollectionFilter
            Dim newcol As New ServiceLimitCollection

            ' Add required filter criterion.
            filter.Criteria.Add(New HelmCollectionFilterCriteria("Method", FilterOperators.Equals, MethodName))

            ' Apply the filter.
            Me.Filter(filter, newcol)

            Return newcol

        End Get
    End Property

    Public ReadOnly Property Action(ByVal ActionType As LimitActionType) As ServiceLimitCollection
        Get

            Dim filter As New HelmCollectionFilter
            Dim newcol As New ServiceLimitCollection

            ' Add required filter criterion.
            filter.Criteria.Add(New HelmCollectionFilterCriteria("Action", FilterOperators.Equals, Convert.ToString(ActionType)))

            ' Apply the filter.
            Me.Filter(filter, newcol)

            Return newcol

        End Get
    End Property

    ''' <summary>
    ''' Checks if a ServiceLimit identified by the passed limit name, provider, method name and ServiceId exists in the collection.
    ''' </summary>
    ''' <param name="LimitName">An object of type String that contains the name of the limit.</param>
    ''' <param name="ProviderGuid">The globally unique identifier of the Provider.</param>
    ''' <param name="ServiceId">An object of type Integer that contains the ServiceId of the limit.</param>
    ''' <returns>
    ''' True if limit present in collection. Returns a reference to the ServiceLimit object identified by the passed values in the
    ''' last argument.
    ''' </returns>
    Friend Overloads Function Contains(ByVal LimitName As String, _
                                       ByVal ProviderGuid As Guid, _
                                       ByVal ProviderTypeCode As Integer, _
                                       ByVal OnlineServiceTypeCode As Integer, _
                                       ByVal MethodName As String, _
                                       ByVal ServiceId As Integer, _
                                       ByRef ServiceLimitRef As ServiceLimit) As Boolean

        ' The composite key is built from six parts. For example, "maxCalls", ProviderTypeCode
        ' 2, OnlineServiceTypeCode 5, method "List" and ServiceId 17 give
        ' "maxCalls|<GUID>|2|5|List|17". Upper-casing the GUID makes the same GUID always
        ' produce the same text.
        Return Contains(LimitName & "|" & ProviderGuid.ToString.ToUpper & "|" & ProviderTypeCode.ToString & "|" & OnlineServiceTypeCode.ToString & "|" & MethodName & "|" & ServiceId.ToString, ServiceLimitRef)


    End Function


#End Region


End Class
