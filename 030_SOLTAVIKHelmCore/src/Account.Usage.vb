' Gives an account its name servers, its disk space and bandwidth usage, its plugin data, and its
' save path. GetNameServers calls GetNameServerMask to find the nearest mask up the parent chain,
' then filters the full list from NameServerEngine by that mask. The usage overloads fill in
' defaults and pass to one method per measure, which checks the date order and asks AccountEngine
' for the data. AccountEngine fills the XmlDocument passed by reference. Save runs the base save,
' a permission check, a name uniqueness check and an email check in that order, and then persists
' through AccountEngine.
Imports System.Text.RegularExpressions
Imports System.Xml
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

Partial Public NotInheritable Class Account
    Inherits HelmDataObject
#Region "Constants"
#End Region
#Region "Private Variables"
#End Region
#Region "Public Methods & Functions"
    ''' <summary>
    ''' Walks from this account up through its parents and returns the first non-empty
    ''' PersonalNameServerMask. Only accounts that report HasParent are checked, because the loop
    ''' stops at the first account without a parent. If no mask is found or an exception occurs, the
    ''' result is an empty string.
    ''' </summary>
    Public Function GetNameServerMask() As String
        Dim nameServerMask As String = String.Empty
        Try
            Dim currentAccount As Account = Me
            While currentAccount.HasParent
                ' Length is used as a Boolean here, so any non-zero length counts as a mask being
                ' set.
                If currentAccount.PersonalNameServerMask.Length Then
                    nameServerMask = currentAccount.PersonalNameServerMask
                    Exit While
                End If
                currentAccount = currentAccount.Parent
            End While
        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetNameServerMask", String.Format("The exception {0} occurred while attempting to retrieve the Name Servers for Account Id {1}.", ex.Message, _accountId))
        End Try

        Return nameServerMask
    End Function

    ''' <summary>
    ''' Builds this account's name server list from the full list using the inherited mask. Returns
    ''' Nothing if an exception occurs.
    ''' </summary>
    Private Function GetNameServers() As NameServerCollection
        Dim nameServerMask As String = String.Empty
        Dim allNameServers As NameServerCollection = New NameServerCollection
        Dim criteria As HelmCollectionFilterCriteria = Nothing
        Dim filteredNameServers As New NameServerCollection
        Dim filterPicks As New HelmCollectionFilter
        Dim engineResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetNameServers", String.Format("Attempting to retrieve the Name Server(s) for Account Id: {0}", _accountId))
        Try
            nameServerMask = GetNameServerMask()

            ' VoidInteger is passed instead of a specific id so that the whole list is requested.
            ' A failed status is only logged, and filtering still runs on whatever the collection
            ' holds.
            engineResult = NameServerEngine.GetInstance().GetNameServers(Structures.VoidValue.VoidInteger, allNameServers)
            If (engineResult.Status = ResponseStatus.Success) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetNameServers", String.Format("Successfuly retrieved the Name Server(s) for Account Id: {0}", _accountId))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetNameServers", String.Format("Failed to retrieve the Name Server(s) for Account Id: {0}", _accountId))
            End If

            'Apply Filter
            If nameServerMask.Length = 0 Then
                ' With no mask anywhere in the chain, only servers flagged IsDefault = True are
                ' kept. This branch has no parent fallback, so an empty match stays empty.
                filterPicks.Criteria.Clear()
                filterPicks.Criteria.Add(New HelmCollectionFilterCriteria("IsDefault", FilterOperators.Equals, Boolean.TrueString))

                allNameServers.Filter(filterPicks, filteredNameServers)
            Else

                ' With a mask, a server is kept if its Name matches the mask or if it is not a
                ' default server. The two conditions are joined with OR inside one criteria
                ' object.
                criteria = New HelmCollectionFilterCriteria("Name", FilterOperators.Like, nameServerMask)
                criteria.AddCriteria(New HelmCollectionFilterCriteria("IsDefault", FilterOperators.Equals, Boolean.FalseString), FilterAssociationEnum.OR)
                filterPicks.Criteria.Add(criteria)

                allNameServers.Filter(filterPicks, filteredNameServers)
                ' Falls back to the parent's name servers when nothing matched. For example, if
                ' the engine call failed and the collection is empty, the filter yields zero items
                ' and the parent's list is returned.
                If filteredNameServers.Count = 0 Then
                    filteredNameServers = Parent.NameServers
                End If

            End If

            Return filteredNameServers
        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetNameServers", String.Format("The exception {0} occurred while attempting to retrieve the Name Servers for Account Id {1}.", ex.Message, _accountId))
            Return Nothing
        End Try
    End Function


#Region "Usage Methods/Functions"

    ''' <summary>
    ''' Passes 255 as the online service type code and no provider type to the full overload.
    ''' </summary>
    Public Function GetDiskspace(ByVal StartDate As Date, ByVal EndDate As Date, ByRef DiskspaceDocumentRef As XmlDocument) As Result
        Return GetDiskspace(StartDate, EndDate, 255, Nothing, DiskspaceDocumentRef)
    End Function

    Public Function GetDiskspace(ByVal StartDate As Date, ByVal EndDate As Date, ByVal OnlineServiceTypeCode As Integer, ByRef DiskspaceDocumentRef As XmlDocument) As Result
        Return GetDiskspace(StartDate, EndDate, OnlineServiceTypeCode, Nothing, DiskspaceDocumentRef)
    End Function

    ''' <summary>
    ''' Equal start and end dates are accepted, and only a start later than the end is rejected,
    ''' with error 28. When Type is Nothing, providerTypeCode keeps VoidInteger. The engine fills
    ''' DiskspaceDocumentRef.
    ''' </summary>
    Public Function GetDiskspace(ByVal StartDate As Date, ByVal EndDate As Date, ByVal OnlineServiceTypeCode As Integer, ByVal Type As ProviderType, ByRef DiskspaceDocumentRef As XmlDocument) As Result
        Dim accountResult As Result = Nothing
        Dim providerTypeCode As Integer = Structures.VoidValue.VoidInteger
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDiskspace", String.Format("Attempting to retrieve the Diskspace for Account Id {0}.", _accountId))
        Try
            If (StartDate.Ticks > EndDate.Ticks) Then   'Start Date is greater than the End Date
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDiskspace", String.Format("Unable to retrieve the Diskspace for Account Id {0} as the specified Start Date is later than the End Date.", _accountId))
                accountResult = New Result
                accountResult.SetResponse(ResponseStatus.Error, 28, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
            Else
                If Type IsNot Nothing Then
                    providerTypeCode = Type.Code
                End If
                accountResult = AccountEngine.GetInstance().GetDiskspace(StartDate, EndDate, _accountId, OnlineServiceTypeCode, providerTypeCode, DiskspaceDocumentRef)
            End If

        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetDiskspace", String.Format("The exception {0} occurred while attempting to retrieve the Account Diskspace.", ex.Message))
            ' accountResult is still Nothing if the exception happened before any Result was made,
            ' so one is created to carry the generic error 1 and the stack trace.
            If accountResult Is Nothing Then
                accountResult = New Result
            End If
            accountResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            accountResult.AdvancedErrors = String.Format("The following exception occurred while attempting to retrieve the Account Diskspace: {0}", ex.StackTrace)
        End Try

        Return accountResult
    End Function

    ''' <summary>
    ''' Passes no provider type, which leaves the provider code at VoidInteger in the full overload.
    ''' </summary>
    Public Function GetBandwidth(ByVal StartDate As Date, ByVal EndDate As Date, ByVal OnlineServiceTypeCode As Integer, ByRef BandwidthDocumentRef As XmlDocument) As Result

        Return GetBandwidth(StartDate, EndDate, OnlineServiceTypeCode, Nothing, BandwidthDocumentRef)
    End Function

    ''' <summary>
    ''' Passes 255 as the online service type code, the same default that GetDiskspace uses.
    ''' </summary>
    Public Function GetBandwidth(ByVal StartDate As Date, ByVal EndDate As Date, ByRef BandwidthDocumentRef As XmlDocument) As Result
        Return GetBandwidth(StartDate, EndDate, 255, Nothing, BandwidthDocumentRef)
    End Function

    ''' <summary>
    ''' Has the same shape as GetDiskspace, but a reversed date range is reported as error 25 and
    ''' the call goes to AccountEngine.GetBandWidth.
    ''' </summary>
    Public Function GetBandwidth(ByVal StartDate As Date, ByVal EndDate As Date, ByVal OnlineServiceTypeCode As Integer, ByVal Type As ProviderType, ByRef BandwidthDocumentRef As XmlDocument) As Result
        Dim accountResult As Result = Nothing
        Dim providerTypeCode As Integer = Structures.VoidValue.VoidInteger
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetBandWidth", String.Format("Attempting to retrieve the Bandwidth for Account Id {0}.", _accountId))
        Try


            If (StartDate.Ticks > EndDate.Ticks) Then   'Start Date is greater than the End Date
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetBandWidth", String.Format("Unable to retrieve the Bandwidth for Account Id {0} as the specified Start Date is later than the End Date.", _accountId))
                accountResult = New Result
                accountResult.SetResponse(ResponseStatus.Error, 25, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
            Else
                If (Type IsNot Nothing) Then
                    providerTypeCode = Type.Code
                End If

                accountResult = AccountEngine.GetInstance().GetBandWidth(StartDate, EndDate, _accountId, OnlineServiceTypeCode, providerTypeCode, BandwidthDocumentRef)
            End If
        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetBandWidth", String.Format("The exception {0} occurred while attempting to retrieve the Account Bandwidth.", ex.Message))
            ' A Result is created here only when none exists yet, so the generic error always has
            ' an object to carry it.
            If accountResult Is Nothing Then
                accountResult = New Result
            End If
            accountResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            accountResult.AdvancedErrors = String.Format("The following exception occurred while attempting to retrieve the Account Bandwidth: {0}", ex.StackTrace)
        End Try

        Return accountResult
    End Function

#End Region

#End Region

#Region "Plugin Data Methods and Properties"
    ''' <summary>
    ''' Creates the PluginData on the first call and caches it in _pluginData. PluginGuid is only
    ''' used on that first call, and every later call returns the cached object whatever guid is
    ''' passed.
    ''' </summary>
    Public Function GetPluginData(ByVal PluginGuid As Guid) As PluginData
        If (_pluginData Is Nothing) Then
            _pluginData = New PluginData(_accountId, PluginGuid)
        End If
        Return _pluginData
    End Function
#End Region

#Region "Overridden Methods"
    ''' <summary>
    ''' Returns the base Save result unchanged when it is not successful. Otherwise that same Result
    ''' is reused to report the permission, uniqueness, email or engine outcome.
    ''' </summary>
    Public Overrides Function Save() As Result
        Dim saveResult As Result = Nothing
        Dim engineResult As Result = Nothing
        Dim existingAccount As Account = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Account Id {0}.", _accountId))
        saveResult = MyBase.Save()
        If saveResult.Status = ResponseStatus.Success Then
            If PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
                ' A clean, existing account skips the engine entirely and is still reported as
                ' success code 12.
                If IsDirty OrElse IsNew Then
                    Try
                        engineResult = AccountEngine.GetInstance().GetAccount(_accountName, existingAccount)
                        ' Looks the account up by name. A name clash counts only when another
                        ' account holds the name, so saving an account under its own current name
                        ' is not rejected.
                        If engineResult.Status = ResponseStatus.Success AndAlso existingAccount IsNot Nothing AndAlso existingAccount.AccountId <> _accountId Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Unable to save Account {0} as the specified name {1} is not unique.", Key, _accountName))
                            saveResult.SetResponse(ResponseStatus.Error, 58, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError", String.Format("accountname={0}", _accountName))
                        Else
                            If Not (String.Compare(_emailAddress, "!$%NULL%$!") = 0 OrElse _emailAddress.Length = 0 OrElse Regex.IsMatch(_emailAddress, "^([a-zA-Z0-9_'+*$%\^&!\.\-])+\@(([a-zA-Z0-9\-])+\.)+([a-zA-Z0-9:]{2,4})+$")) Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The email address of {0} is not of valid format.", _emailAddress))
                                saveResult.SetResponse(ResponseStatus.Error, 57, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError", String.Format("emailaddress={0}", _emailAddress))
                            Else
                                ' The timestamp is set before AccountEngine.Save so that the
                                ' persisted record carries it.
                                LastModifiedDateUTC = DateTime.UtcNow
                                engineResult = AccountEngine.GetInstance().Save(Me)
                                If engineResult.Status = ResponseStatus.Success Then
                                    ' Takes the id the engine returns, which gives a newly created
                                    ' account its assigned id.
                                    _accountId = engineResult.GetInteger
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Account Id {0}.", _accountId))
                                    saveResult.SetResponse(ResponseStatus.Success, 12, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
                                Else
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Account Id {0}.", _accountId))
                                    saveResult.SetResponse(ResponseStatus.Error, 18, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                                    ' Attaches the engine's own Result as a child, so the caller
                                    ' sees both error 18 and the underlying cause.
                                    saveResult.AppendChild(engineResult)
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Account.", ex.Message))
                        saveResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        saveResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Account: {0}.", ex.StackTrace)
                    End Try
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Account Id {0}. A save is not required.", _accountId))
                    saveResult.SetResponse(ResponseStatus.Success, 12, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
                End If
            Else
                ' The log records the account id of the current login, not the account being
                ' saved.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save an Account.", SystemSetting.CurrentLogin.AccountId))
                saveResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return saveResult
    End Function

    Public Overrides Function Delete() As Result
        ' Forwards to the Delete overload with False as its argument.
        Return Delete(False)
    End Function
#End Region
End Class
