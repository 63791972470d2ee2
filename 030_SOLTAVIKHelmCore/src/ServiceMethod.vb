Imports System.Collections.Generic
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

#Region " ServiceMethod "

''' <summary>
'''     This class represents a service method and it is used to interact with the database, as well
'''     as with other systems that require Service Method information.
''' </summary>
Public NotInheritable Class ServiceMethod : Inherits ProviderMethod

    ''' <summary>
    ''' Passed to every log call so entries show which class wrote them.
    ''' </summary>
    Private Const ClassName As String = "ServiceMethod"

#Region " Constructor "

    ''' <summary>
    '''     Creates a new instance of this object.
    ''' </summary>
    ''' <param name="ServiceId">Id associated with the parent service</param>
    ''' <param name="ProviderMethodId">Method Id that is retrieved from the Provider Method table</param>
    ''' <param name="ProviderGuid">Module Id that is retrieved from the Provider Method table</param>
    ''' <param name="ProviderMethodName">Method Name that is retrieved from the Provider Method table</param>
    ''' <param name="ProviderMethodFriendlyName">Friendly Name that is retrieved from the Provider Method table</param>
    ''' <param name="IsReadOnly">Flag indicating if the method is read only or not</param>
    Public Sub New(ByVal ServiceId As Int32, _
            ByVal ProviderMethodId As Int32, _
            ByVal ProviderGuid As System.Guid, _
            ByVal ProviderMethodName As String, _
            ByVal ProviderMethodFriendlyName As String, _
            ByVal IsReadOnly As Boolean, _
            ByVal IsSubDomainsRequired As Boolean, _
            ByVal IsDomainAliasesRequired As Boolean, _
            ByVal CreationDate As Date, _
            ByVal LastModifiedDate As Date)

        MyBase.New(ProviderMethodId, _
            ProviderGuid, _
            ProviderMethodName, _
            ProviderMethodFriendlyName, _
            IsReadOnly, _
            IsSubDomainsRequired, _
            IsDomainAliasesRequired, _
            CreationDate, _
            LastModifiedDate)

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        ' Assigned only here. Key, ParentService and the parameter lookup all depend on it.
        m_ServiceId = ServiceId

    End Sub

#End Region

#Region "Private members"

    Private m_ServiceId As Int32

    ''' <summary>
    '''     The service associated with this method
    ''' </summary>
    Private m_Service As Service = Nothing

    ''' <summary>
    '''     A collection of parameters for the method
    ''' </summary>
    Private m_Parameters As ServiceMethodParameterCollection = Nothing

#End Region

#Region " Properties "

    ''' <summary>
    '''     Service Id
    ''' </summary>
    Public ReadOnly Property ServiceId() As Int32
        Get
            Return m_ServiceId
        End Get
    End Property

    ''' <summary>
    '''     Gets the service method parameters.
    ''' </summary>
    Public ReadOnly Property Parameters() As ServiceMethodParameterCollection
        Get
            ' Reference parameters are left out here. Internal callers that need them call
            ' GetParameters(False).
            Return MyClass.GetParameters(True)
        End Get
    End Property

    ''' <summary>
    '''     Parent Service
    ''' </summary>
    Public ReadOnly Property ParentService() As Service
        Get
            ' The service is loaded on first access and cached. If the lookup leaves it
            ' Nothing, the next access tries again.
            If m_Service Is Nothing Then
                ServiceEngine.GetService(m_ServiceId, True, m_Service)
            End If
            Return m_Service
        End Get
    End Property

    ''' <summary>
    '''     Returns a key that can be used to identify the service method in a collection.of methods.
    ''' </summary>
    Public Overrides Readonly Property Key() As String
        Get
            ' Builds the collection key as service id, a pipe, then method id (service 12,
            ' method 345 gives "12|345"). Contains in ServiceMethodCollection builds the same
            ' string, so both must change together or lookups stop matching.
            Return String.Concat(m_ServiceId, "|", MyClass.MethodId)
        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    '''     This function will return a list of parameters that are associated with the method or action. If the reference
    '''     parameter is set then any method parameters that are used as a reference to another table will be filtered
    '''     out of the result set.
    ''' </summary>
    Friend Function GetParameters(ByVal ExcludeReferenceParameters As Boolean) As ServiceMethodParameterCollection

        Dim Parms As New ServiceMethodParameterCollection
        Dim Parm As ServiceMethodParameter

        ' Parameters load from the engine once and are cached. Later calls reuse the cached
        ' list. Each call returns a new collection that holds the same parameter objects.
        If m_Parameters Is Nothing Then
            m_Parameters = New ServiceMethodParameterCollection
            ServiceMethodParameterEngine.GetInstance.GetParameters(Me.m_ServiceId, _
                Me.MethodId, _
                m_Parameters)
        Else
            m_Parameters.Clean()
        End If

        For Each Parm In m_Parameters

            ' A parameter whose type is not "reference" (compared case-insensitively) is
            ' always kept. A reference parameter is kept only when ExcludeReferenceParameters
            ' is False. The empty first branch falls through to the Add below.
            If String.Compare(Parm.Type, "reference", True) <> 0 OrElse _
                ExcludeReferenceParameters = False Then
            ElseIf ExcludeReferenceParameters Then
                Continue For
            End If

            Parms.Add(Parm)

        Next

        Return Parms

    End Function

    ''' <summary>
    '''     This method sets whether or not the service method requests a sub domain list from each
    '''     provider that part of the service.
    ''' </summary>
    ''' <param name="IsRequired">Is the sub domain list required</param>
    Friend Sub SetSubDomainsRequired(ByVal IsRequired As Boolean)

        ' Marks the object dirty so Save does not skip it as unchanged.
        p_isSubDomainListRequired = IsRequired
        MyClass.IsDirty = True

    End Sub


    Friend Sub SetDomainAliasesRequired(ByVal IsRequired As Boolean)

        ' Marks the object dirty so Save does not skip it as unchanged.
        p_isDomainAliasListRequired = IsRequired
        MyClass.IsDirty = True

    End Sub

    ''' <summary>
    '''     This function will save the existing object.
    ''' </summary>
    ''' <returns>Result object containing the result of the operation.</returns>
    Public Overrides Function Save() As SOLTAVIK.Helm.Response.Result

        Dim Result As Response.Result = Nothing
        Dim ComplexResult As Response.Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format( _
            "Attempting to save the Service Method {0}.", MyClass.Key))

        ' The base save runs before the permission check, so its failures are reported ahead
        ' of a security error. The same Result object is then reused for every later response.
        Result = MyBase.Save

        If Result.Status <> ResponseStatus.Success Then
            Return Result
        End If

        If PermissionEngine.GetInstance.CheckPermission("UpdateService") = False Then

            'Filing is being denied because the account associated with this process does
            'not have the permission to access this object.

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                String.Format("The Account Id: {0} has insufficient permissions to save a Service Method.", _
                SystemSetting.CurrentLogin.AccountId))

            Result.SetResponse(ResponseStatus.Error, _
                1, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "SecurityError")

            Return Result

        Else

            'Ensures that the object has been manipulated.
            'A save will not occur if no changes have been made to the object.
            If IsDirty = True OrElse IsNew = True Then

            Else

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format( _
                    "No data has changed for Service Method {0}. A save is not required.", _
                    MyClass.Key))

                ' May not have to save but we were successful.
                Result.SetResponse(ResponseStatus.Success, _
                    7, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "ServiceSuccess")

                Return Result

            End If

        End If

        Try

            ' Set before the engine save so the stored row carries it. If the save fails, the
            ' new timestamp still stays on the object.
            LastModifiedDateUTC = DateTime.UtcNow

            ComplexResult = ServiceMethodEngine.GetInstance.Save(Me)

            If ComplexResult.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format( _
                    "Successfully saved Service Method {0}.", MyClass.Key))

                Result.SetResponse(ResponseStatus.Success, _
                    7, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "ServiceSuccess")
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format( _
                    "Failed to save Service Method {0}.", MyClass.Key))

                Result.SetResponse(ResponseStatus.Error, _
                    12, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "ServiceError")

                ' Attaches the engine's result so the caller can see why the save failed.
                Result.AppendChild(ComplexResult)

            End If

        Catch e As Exception

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format( _
                "The exception {0} occurred while attempting to save the Service Method.", e.Message))

            Result.SetResponse(ResponseStatus.Error, _
                1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic")

            ' The stack trace goes to the caller, and the message goes to the log.
            Result.AdvancedErrors = String.Format( _
                "The following exception occurred while attempting to save the Service Method: {0}.", _
                e.StackTrace)

        End Try

        Return Result

    End Function

    ''' <summary>
    '''     This method will delete the current Service Method from the database as well as all attached parameters.
    ''' </summary>
    Friend Shadows Function Delete() As Response.Result

        Dim ComplexResult As Response.Result = Nothing
        Dim Result As Response.Result = Nothing
        Dim DeleteSuccess As Boolean = True

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format( _
            "Starting delete process for Service Method (Method Id: {0}, Method Name: {1}).", _
            MethodId, Name))

        ' The base delete runs first. If it fails, its result is returned unchanged and
        ' nothing here is touched.
        Result = MyBase.Delete()

        If Result.Status = ResponseStatus.Success Then

            Try

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format( _
                    "Starting delete of Service Method Parameters."))

                ' Passes False so reference parameters are deleted too. The Parameters
                ' property would leave them out.
                For Each Parameter As ServiceMethodParameter In Me.GetParameters(False)

                    ' Parameters are deleted one at a time before the method row. The loop
                    ' stops at the first failure, and parameters deleted before it stay
                    ' deleted.
                    ComplexResult = Parameter.Delete

                    ' Only an Error status counts as failure. Any other non-success status
                    ' lets the delete carry on.
                    If ComplexResult.Status = ResponseStatus.Error Then

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format( _
                            "Failed to delete Service Method Parameter {0}.", Parameter.Key))

                        DeleteSuccess = False
                        Exit For

                    End If

                Next

                If DeleteSuccess Then
                    ComplexResult = ServiceMethodEngine.GetInstance.Delete(Me)
                    If ComplexResult.Status = ResponseStatus.Error Then DeleteSuccess = False
                End If

                If DeleteSuccess Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format( _
                        "Successfully deleted Service Method {0}.", MyClass.Key))

                    Result.SetResponse(ResponseStatus.Success, _
                        8, _
                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                        "ServiceSuccess")

                    ' Marked deleted only when every parameter and the method row were
                    ' removed.
                    MyClass.IsDeleted = True

                Else

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format( _
                        "Failed to delete Service Method {0}.", MyClass.Key))

                    Result.SetResponse(ResponseStatus.Error, _
                        13, _
                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                        "ServiceError")

                    Result.AppendChild(ComplexResult)

                End If

            Catch e As Exception

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format( _
                    "The exception {0} occurred while attempting to delete the Service Method.", e.Message))

                Result.SetResponse(ResponseStatus.Error, _
                    1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic")

                Result.AdvancedErrors = String.Format( _
                    "The following exception occurred while attempting to delete the Service Method: {0}.", _
                    e.StackTrace)

            End Try

        End If

        Return Result

    End Function

#End Region

End Class

#End Region

#Region " ServiceMethodCollection "

''' <summary>
''' A list of service methods, looked up by the "ServiceId|MethodId" key that ServiceMethod.Key
''' produces.
''' </summary>
Public NotInheritable Class ServiceMethodCollection : Inherits HelmObjectList(Of ServiceMethod)

    Private Const ClassName As String = "ServiceMethodCollection"

#Region " Constructor "

    ''' <summary>
    '''     Provides a public way to create a new object instance.
    ''' </summary>
    Public Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    '''     Gets the object at a specific index in the list.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As ServiceMethod
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    '''     Gets an object from the collection based on the parent service id and the provider method id. If the object
    '''     does not exist in the collection yet, it will be retrieved from the database.
    ''' </summary>
    Public Overloads ReadOnly Property Entry(ByVal ServiceId As Int32, ByVal ProviderMethodId As Int32) As ServiceMethod
        Get
            Dim Result As Response.Result = Nothing
            Dim Method As ServiceMethod = Nothing

            Try

                ' When found, Contains fills Method, so no database call is made.
                If MyClass.Contains(ServiceId, ProviderMethodId, Method) = False Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format( _
                        "Service Method (ServiceId: {0}, ProviderMethodId: {1}) is not in the collection. Attempting to retrieve the Service Method from the database.", _
                        ServiceId, ProviderMethodId))

                    Result = ServiceMethodEngine.GetInstance.GetMethod(ServiceId, ProviderMethodId, _
                            Method)

                    ' Adding the loaded method means later calls for the same pair are served
                    ' from the list.
                    If Result.Status = ResponseStatus.Success AndAlso _
                        Not Method Is Nothing Then MyClass.Add(Method)

                End If

            Catch e As Exception

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format( _
                    "The exception {0} occurred while attempting to retrieve the Service Method from the collection.", _
                    e.Message))

            End Try

            Return Method

        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    '''     This method will determine if the collection contains a specific object based on the service
    '''     id and the provider method id.
    ''' </summary>
    ''' <param name="ServiceId">Id associated with the parent service</param>
    ''' <param name="ProviderMethodId">Id associated with the provider method</param>
    ''' <param name="ServiceMethodRef">The object from the collection</param>
    ''' <returns>Returns a boolean to denote whether or not the object exists.</returns>
    Public Overloads Function Contains(ByVal ServiceId As Int32, ByVal ProviderMethodId As Int32, _
        ByRef ServiceMethodRef As ServiceMethod) As Boolean

        ' The key must match ServiceMethod.Key exactly ("ServiceId|ProviderMethodId"), or
        ' methods already in the list will not be found and Entry will load duplicates.
        Return MyBase.Contains(String.Concat(ServiceId, "|", ProviderMethodId), ServiceMethodRef)

    End Function

    ''' <summary>
    '''     This method will perform a find on the collection based on the method name and the module Id.
    ''' </summary>
    ''' <param name="MethodName">The name of the method to locate</param>
    ''' <param name="ModuleGuid">The guid associated with the method</param>
    ''' <param name="ServiceMethodRef">The object found from the search operation</param>
    ''' <returns>Returns a boolean value indicating success of the request.</returns>
    Public Function Find(ByVal MethodName As String, ByVal ModuleGuid As System.Guid, _
        ByRef ServiceMethodRef As ServiceMethod) As Boolean

        Dim Filter As New HelmCollectionFilter
        Dim Collection As New ServiceMethodCollection
        Dim Success As Boolean = False

        Filter.Criteria.Add(New HelmCollectionFilterCriteria("Name", FilterOperators.Equals, MethodName))
        ' The module guid is compared in its string form.
        Filter.Criteria.Add(New HelmCollectionFilterCriteria("ModuleGuid", FilterOperators.Equals, ModuleGuid.ToString))

        Me.Filter(Filter, Collection)

        ' Succeeds only on exactly one match. With no match or with duplicates it returns
        ' False and leaves ServiceMethodRef as it was.
        If Collection.Count = 1 Then
            Success = True
            ServiceMethodRef = Collection.Item(0)
        End If

        Return Success

    End Function

    ''' <summary>
    '''     This function returns a new collection that excludes all of the read only methods.
    ''' </summary>
    ''' <returns>The collection containing service methods that are not read only.</returns>
    Public Function ExcludeReadOnly() As ServiceMethodCollection

        Dim Collection As New ServiceMethodCollection
        Dim Filter As New HelmCollectionFilter

        ' Boolean.FalseString is "False". Matching methods go into a new collection.
        Filter.Criteria.Add(New HelmCollectionFilterCriteria("IsReadOnly", FilterOperators.Equals, Boolean.FalseString))

        Me.Filter(Filter, Collection)

        Return Collection

    End Function

#End Region

End Class

#End Region
