' Holds one receive-side message property, identified by its name, a messaging plug-in Guid and an
' account id, on top of PropertyBase's name, value and dates. Save and Delete first run the base
' class operation, then check the update-message permission, then hand the work to
' ReceivePropertyEngine. Each outcome is folded into the single Result that the base call
' returned. Values fetches the allowed options from CoreEngine on first use and caches them.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Notification

''' <summary>
''' Represents a Receive Property object.
''' </summary>
Public NotInheritable Class ReceiveProperty
    Inherits PropertyBase

#Region "Private Constants"
    Private Const ClassName As String = "ReceiveProperty"
#End Region
#Region "Member Variables"
    ''' <summary>
    ''' Assigning Nothing to a Guid gives Guid.Empty; the constructor always overwrites it.
    ''' </summary>
    Private _pluginGuid As Guid = Nothing
    Private _accountId As Integer
    ''' <summary>
    ''' Cache for Values; it stays Nothing until the first read of Values loads it.
    ''' </summary>
    Private _possibleValues As Base.Enumerators.Enumerator = Nothing
#End Region
#Region "Constructors"
    ''' <summary>
    ''' Initializes a new instance of the ReceiveProperty class.
    ''' </summary>
    ''' <param name="PropertyName">The name of the Receive Property.</param>        
    ''' <param name="PluginGuid">The Guid of the Messaging Plug-in to which the Receive Property applies.</param>
    ''' <param name="AccountId">The Account Id of the Account to which the Receive Property applies.</param>
    ''' <param name="PropertyValue">The value of the Receive Property.</param>
    ''' <param name="CreationDate">The date the Receive Property was created.</param>
    ''' <param name="LastModifiedDate">The date the Receive Property was last modified.</param>
    Friend Sub New(ByVal PropertyName As String, _
                   ByVal PluginGuid As Guid, _
                   ByVal AccountId As Integer, _
                   ByVal PropertyValue As String, _
                   ByVal CreationDate As Date, _
                   ByVal LastModifiedDate As Date)
        ' The base class keeps the name, value and both dates; only the plug-in Guid and account
        ' id are stored here.
        MyBase.New(PropertyName, _
                   PropertyValue, _
                   CreationDate, _
                   LastModifiedDate)
        Log.Debug("SOLTAVIK.Helm.Core.dll", _
                      ClassName, _
                      "Constructor", _
                      "Creating a new object instance.")
        _pluginGuid = PluginGuid
        _accountId = AccountId
    End Sub
#End Region
#Region "Public Properties"
    ''' <summary>
    ''' Gets the Guid of the Messaging Plug-in to which the Receive Property applies.
    ''' </summary>
    Public ReadOnly Property PluginGuid() As Guid
        Get
            Return _pluginGuid
        End Get
    End Property
    ''' <summary>
    ''' Gets the Account Id of the Account to which the Receive Property applies.
    ''' </summary>
    Public ReadOnly Property AccountId() As Integer
        Get
            Return _accountId
        End Get
    End Property
    ''' <summary>
    ''' Gets a list of possible values for the ReceiveProperty.
    ''' </summary>
    Public ReadOnly Property Values() As Base.Enumerators.Enumerator
        Get
            If _possibleValues Is Nothing Then
                ' While the cache is still Nothing, each read of Values repeats this CoreEngine
                ' call, so a lookup that yields no options is tried again on the next access.
                CoreEngine.GetInstance.GetMessagePluginPropertyOptions(Me.Name, _
                                                                       Me.PluginGuid, _
                                                                       MessagePropertyTypeEnum.ReceiveOption, _
                                                                       _possibleValues)
            End If
            Return _possibleValues
        End Get
    End Property
#End Region
#Region "Key Property"
    ''' <summary>
    ''' Unique key to identify a ReceiveProperty object.
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            ' For example, a base key "Timeout", a plug-in Guid and account 7 give "Timeout|<GUID
            ' IN UPPER CASE>|7". The collection's Contains builds its lookup string in the same
            ' pattern from the property name, so its lookups match only while MyBase.Key yields
            ' that name.
            Return MyBase.Key & "|" & _pluginGuid.ToString.ToUpper & "|" & _accountId
        End Get
    End Property
#End Region
#Region "Save Method"
    ''' <summary>
    ''' Saves the Receive Property.
    ''' </summary>
    ''' <returns>Returns a Helm Result object.</returns>
    Public Overrides Function Save() As Result
        Dim res As Result = Nothing
        Dim updateRes As Result = Nothing
        Log.Debug(CoreConstants.AssemblyFileName, _
                  ClassName, _
                  "Save", _
                  String.Format("Attempting to save the Receive Property {0}.", Me.Key))
        ' The base Save runs first and its Result is the object that gets returned. If that Result
        ' is not Success, it is returned unchanged, with no permission check and no engine call.
        res = MyBase.Save()

        If res.Status = ResponseStatus.Success Then
            ' The same update-message permission controls both saving and deleting a Receive
            ' Property.
            If PermissionEngine.GetInstance.CheckPermission(CoreConstants.PERMISSION_UPDATE_MESSAGE) Then

                ' A property that is neither dirty nor new skips the engine and still reports
                ' success.
                If IsDirty() OrElse IsNew() Then
                    Try
                        ' The timestamp is set before the engine call so that the saved data
                        ' includes it; it stays on the object even if the save then fails.
                        Me.LastModifiedDateUTC = Date.UtcNow
                        updateRes = ReceivePropertyEngine.GetInstance.Save(Me)
                        If updateRes.Status = ResponseStatus.Success Then
                            Log.Debug(CoreConstants.AssemblyFileName, _
                                      ClassName, _
                                      "Save", _
                                      String.Format("Successfully saved Receive Property {0}.", Me.Key))
                            ' On success the base Result is overwritten with a message that
                            ' carries the property name.
                            res.SetResponse(ResponseStatus.Success, _
                                            ResponseMessage.MessageSuccess, _
                                            "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                            "MessageSuccess", _
                                            String.Format("propertyname={0}", _
                                                          Me.Name))
                        Else
                            Log.Debug(CoreConstants.AssemblyFileName, _
                                      ClassName, _
                                      "Save", _
                                      String.Format("Failed to save Receive Property {0}.", Me.Key))
                            res.SetResponse(ResponseStatus.Failure, _
                                            ResponseMessage.MessageError, _
                                            "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                            "MessageError", _
                                            String.Format("propertyname={0}", _
                                                          Me.Name))

                            ' The engine's own Result is attached as a child, so its failure
                            ' details reach the caller under this message.
                            res.AppendChild(updateRes)
                        End If
                    Catch ex As Exception
                        ' Any exception is caught here, including ones that are not database
                        ' errors, and it becomes a failure Result instead of propagating.
                        Log.Error(CoreConstants.AssemblyFileName, _
                                  ClassName, _
                                  "Save", _
                                  String.Format("The exception {0} occurred while attempting to save the Receive Property.", _
                                                ex.Message))
                        res.SetResponse(ResponseStatus.Failure, _
                                        ResponseMessage.ProcedureFailure, _
                                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                        "Generic")
                        ' The stack trace, not the exception message, goes into AdvancedErrors;
                        ' the message only reaches the log.
                        res.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Receive Property: {0}.", _
                                                            ex.StackTrace)
                    End Try
                Else
                    Log.Debug(CoreConstants.AssemblyFileName, _
                              ClassName, _
                              "Save", _
                              String.Format("No data has changed for Receive Property {0}. A save is not required.", _
                                            Me.Key))
                    ' Unchanged data counts as a successful save.
                    res.SetResponse(ResponseStatus.Success, _
                                    ResponseMessage.MessageSuccess, _
                                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                    "MessageSuccess", _
                                    String.Format("propertyname={0}", _
                                                  Me.Name))
                End If
            Else
                ' The account id logged is the current login's, not the AccountId of this
                ' property.
                Log.Debug(CoreConstants.AssemblyFileName, _
                          ClassName, _
                          "Save", _
                          String.Format("The Account Id: {0} has insufficient permissions to save a Receive Property.", _
                                        SystemSetting.CurrentLogin.AccountId))
                res.SetResponse(ResponseStatus.Failure, _
                                ResponseMessage.SecurityError, _
                                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                "SecurityError")
            End If
        End If
        Return res
    End Function
#End Region
#Region "Delete Method"
    ''' <summary>
    ''' Deletes the Receive Property.
    ''' </summary>
    ''' <returns>Returns a Helm Result object.</returns>
    Public Overrides Function Delete() As Result
        Dim res As Result = Nothing
        Dim deleteRes As Result = Nothing
        Log.Debug(CoreConstants.AssemblyFileName, _
                  ClassName, _
                  "Delete", _
                  String.Format("Attempting to delete the Receive Property {0}.", Me.Key))
        ' As in Save, a failing base Delete is returned as is, before the permission check.
        res = MyBase.Delete()

        If res.Status = ResponseStatus.Success Then
            If PermissionEngine.GetInstance.CheckPermission(CoreConstants.PERMISSION_UPDATE_MESSAGE) Then
                Try
                    ' Unlike Save, there is no dirty or new check here; the engine is called
                    ' whenever the permission holds.
                    deleteRes = ReceivePropertyEngine.GetInstance.Delete(Me)
                    If deleteRes.Status = ResponseStatus.Success Then
                        Log.Debug(CoreConstants.AssemblyFileName, _
                                  ClassName, _
                                  "Delete", _
                                  String.Format("Successfully deleted Receive Property {0}.", Me.Key))
                        res.SetResponse(ResponseStatus.Success, _
                                        ResponseMessage.MessageSuccess, _
                                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                        "MessageSuccess", _
                                        String.Format("propertyname={0}", _
                                                      Me.Name))
                        ' IsDeleted changes only after the engine reports success, so a failed or
                        ' throwing delete leaves it untouched.
                        IsDeleted = True
                    Else
                        Log.Debug(CoreConstants.AssemblyFileName, _
                                  ClassName, _
                                  "Delete", _
                                  String.Format("Failed to delete the Receive Property {0}.", Me.Key))
                        ' Here deleteRes is not attached to the returned Result, so the engine's
                        ' failure details are not passed back from this method.
                        res.SetResponse(ResponseStatus.Failure, _
                                        ResponseMessage.MessageError, _
                                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                        "MessageError", _
                                        String.Format("propertyname={0}", _
                                                      Me.Name))
                    End If
                Catch ex As Exception
                    Log.Error(CoreConstants.AssemblyFileName, _
                              ClassName, _
                              "Delete", _
                              String.Format("The exception {0} occurred while attempting to delete the Receive Property.", _
                                            ex.Message))
                    res.SetResponse(ResponseStatus.Failure, _
                                    ResponseMessage.ProcedureFailure, _
                                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                    "Generic")
                    res.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Receive Property: {0}.", _
                                                        ex.StackTrace)
                End Try
            Else
                Log.Debug(CoreConstants.AssemblyFileName, _
                          ClassName, _
                          "Delete", _
                          String.Format("The Account Id: {0} has insufficient permissions to delete a Receive Property.", _
                                        SystemSetting.CurrentLogin.AccountId))
                res.SetResponse(ResponseStatus.Failure, _
                                ResponseMessage.SecurityError, _
                                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                "SecurityError")
            End If
        End If
        ' Every path returns the Result object that the base Delete produced, changed only in
        ' place by SetResponse.
        Return res
    End Function
#End Region
End Class
