Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Registry
Imports SOLTAVIK.Base
Imports SOLTAVIK.Base.Enumerators

''' <summary>
''' This class represents the SendProperty business entity.  It provides
''' properties and methods required to access SendProperty data and interact 
''' with the database.
''' </summary>
Public NotInheritable Class SendProperty
  Inherits PropertyBase

  '''<value>The name of this class.</value>
  Private Const ClassName As String = "SendProperty"

#Region " Class Variables "

  '''<value>Plugin Guid attribute.</value>
  Private _pluginGuid As Guid

  '''<value>Account Id attribute.</value>
  Private _accountId As Integer

  '''<value>A list of possible values with localized descriptions (PROPERTY).</value>
  Private _possibleValues As Enumerator

#End Region

#Region " Constructors "

  '''<summary>
  ''' This constructor is used to create a new instance of the SendProperty class.
  ''' It accepts all data as parameters.
  '''</summary>
  '''<param name="PropertyName">the value for PropertyName.</param>
  '''<param name="PluginGuid">the value for PluginGuid.</param>
  '''<param name="AccountId">the value for AccountId.</param>
  '''<param name="PropertyValue">the value for PropertyValue.</param>
  '''<param name="CreationDate">the value for CreationDate.</param>
  '''<param name="LastModifiedDate">the value for LastModifiedDate.</param>
  Friend Sub New(ByVal PropertyName As String, ByVal PluginGuid As Guid, ByVal AccountId As Integer, ByVal PropertyValue As String, ByVal CreationDate As DateTime, ByVal LastModifiedDate As DateTime)

    ' The base class holds the name, value and dates. This class adds only the plugin Guid and
    ' the account id.
    MyBase.New(PropertyName, PropertyValue, CreationDate, LastModifiedDate)
    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

    ' Set attributes.
    _pluginGuid = PluginGuid
    ' The plugin Guid and the account id are fixed at construction. Both are part of Key, so
    ' they cannot change after the instance is indexed.
    _accountId = AccountId

  End Sub


#End Region

#Region " Properties "

  '''<summary>
  ''' This property represents the PluginGuid attribute.
  '''</summary>
  Public ReadOnly Property PluginGuid() As Guid
    Get
      Return _pluginGuid
    End Get
  End Property

  '''<summary>
  ''' This property represents the AccountId attribute.
  '''</summary>
  Public ReadOnly Property AccountId() As Int32
    Get
      Return _accountId
    End Get
  End Property

  '''<summary>
  ''' This property returns a list of the available values for the property.
  '''</summary>
  Public ReadOnly Property Values As Enumerator
    Get
      ' The options are loaded on first access only. If the engine call leaves _possibleValues
      ' as Nothing, it is requested again on every later access.
      If _possibleValues Is Nothing Then
        ' Only options of type SendOption are requested for this property name and plugin.
        CoreEngine.GetInstance.GetMessagePluginPropertyOptions(Name, PluginGuid, MessagePropertyTypeEnum.SendOption, _possibleValues)
      End If
      Return _possibleValues
    End Get
  End Property

  '''<summary>
  ''' This property calculates the unique identifier key for this instance.
  ''' It ensures that the objects from inherited instances are retrieved in
  ''' an indexed array.
  '''</summary>
  Public Overrides ReadOnly Property Key() As String
    Get
      ' The Guid is upper-cased so the key does not depend on how the Guid is formatted.
      ' SendPropertyCollection.Contains builds the same name, upper-cased Guid and account id
      ' string, and lookups only hit when both produce identical text.
      Return String.Concat(MyBase.Key, "|", PluginGuid.ToString().ToUpper, "|", _accountId)
    End Get
  End Property

#End Region

#Region " Public Methods "

  '''<summary>
  ''' Save Send Property business entity.  
  ''' It checks for any sort of failure and if it occurs, a Response is returned with the status set accordingly.
  '''</summary>
  Public Overrides Function Save() As Result

    ' Response comes from MyBase.Save. If that fails, it is returned unchanged, and neither
    ' the permission check nor the engine save runs.
    Dim Response As Result = Nothing
    Dim EngineResponse As Result = Nothing

    ' The permission check runs before the dirty check, so a caller without "UpdateMessage" gets
    ' a SecurityError even when nothing changed.
    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Send Property {0}.", Key))

    'Validate fields here.
    Response = MyBase.Save()

    If Response.Status <> ResponseStatus.Success Then

      ' A failed base save is returned as it is.

    ' If permission is denied then throw an exception and report it to the user.
    ElseIf PermissionEngine.GetInstance.CheckPermission("UpdateMessage") Then

      ' If nothing has been changed then do not attempt a save.
      If IsDirty OrElse IsNew = True Then

        ' Any exception from the engine save is caught and turned into a Generic failure
        ' response instead of propagating.
        Try

          ' This was an existing property so set the last modified date.
          LastModifiedDateUTC = DateTime.UtcNow()

          ' Save the Send Property in the database.
          EngineResponse = SendPropertyEngine.GetInstance.Save(Me)

          ' On failure, the engine's response is appended as a child so its detail reaches the
          ' caller.
          If EngineResponse.Status = ResponseStatus.Success Then

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Send Property {0}.", Key))

            ' This response was successful.
            Response.SetResponse(ResponseStatus.Success, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "MessageSuccess", String.Format("propertyname={0}", Name))

          Else

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Send Property {0}.", Key))

            ' Failed to Save
            Response.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "MessageError", String.Format("propertyname={0}", Name))

            ' Append the failure to the response.
            Response.AppendChild(EngineResponse)

          End If

        Catch ex As Exception

          ' Log the Exception.
          Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Send Property.", ex.Message))

          ' Set that a validation error occured.
          Response.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

          ' Set the Help Desk ID so that customer's know what to reference.
          Response.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Send Property: {0}.", ex.StackTrace)

        End Try

      Else

        ' An unchanged property that is not new is reported as a successful save without
        ' touching the database.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Send Property {0}. A save is not required.", Key))

        ' Nothing changed but consider it a save.
        Response.SetResponse(ResponseStatus.Success, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "MessageSuccess", String.Format("propertyname={0}", Name))

      End If

    Else

      ' The account logged is the current login, not the AccountId that this property belongs
      ' to.
      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Send Property.", SystemSetting.CurrentLogin.AccountId))

      ' Set that a validation error occured.
      Response.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")

    End If

    'return the results to the calling object.
    Return Response

  End Function

  '''<summary>
  ''' Removes a plugin property from the database. 
  ''' It checks for any sort of failure and if it occurs, a Response is returned with the status set accordingly.
  '''</summary>
  Public Overrides Function Delete() As Result

    ' Response comes from MyBase.Delete. If that fails, it is returned unchanged, and neither
    ' the permission check nor the engine delete runs.
    Dim Response As Result = Nothing
    Dim EngineResponse As Result = Nothing

    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Send Property {0}.", Key))

    Response = MyBase.Delete()

    ' Validate we were successful in deleting the client field.
    If Response.Status = ResponseStatus.Success Then

      ' If permission is denied then throw an exception and report it to the user.
      If PermissionEngine.GetInstance.CheckPermission("UpdateMessage") Then

        ' Any exception from the engine delete is caught and turned into a Generic failure
        ' response.
        Try

          ' Delete the Send Property in the database.
          EngineResponse = SendPropertyEngine.GetInstance.Delete(Me)

          ' Successful delete.
          If EngineResponse.Status = ResponseStatus.Success Then

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Send Property {0}.", Key))

            ' This response was successful.
            Response.SetResponse(ResponseStatus.Success, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "MessageSuccess", String.Format("propertyname={0}", Name))

            ' IsDeleted is set only after the engine reports success. A failed or thrown delete
            ' leaves it unchanged.
            IsDeleted = True

          Else ' Failed to Delete.

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Send Property {0}.", Key))

            Response.SetResponse(ResponseStatus.Failure, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "MessageError", String.Format("propertyname={0}", Name))

          End If

        Catch ex As Exception

          ' Log the Exception.
          Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the Send Property.", ex.Message))

          ' Set that a validation error occured.
          Response.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

          ' Set the Help Desk ID so that customer's know what to reference.
          Response.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Send Property: {0}.", ex.StackTrace)

        End Try

      Else

        ' The account logged is the current login, not the AccountId that this property belongs
        ' to.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Send Property.", SystemSetting.CurrentLogin.AccountId))

        ' Set that a validation error occured.
        Response.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")

      End If

    End If

    'return the results to the calling object.
    Return Response

  End Function

#End Region

End Class 'SendProperty

''' <summary>
''' This class represents a collection of SendProperty objects.  This class
''' inherits from the HelmObjectList class and provides properties and
''' methods to manipulate the collection.
''' </summary>
Public NotInheritable Class SendPropertyCollection
  Inherits HelmObjectList(Of SendProperty)

  '''<value>The name of this class.</value>
  Private Const ClassName As String = "SendPropertyCollection"

#Region " Constructors "

  '''<summary>
  ''' Create a new instance of the SendPropertyCollection class.
  '''</summary>
  Friend Sub New()
    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
  End Sub

#End Region

#Region " Indexer "

  '''<summary>
  ''' This is the Send Property class indexer. Given an index it will return
  ''' the instance of SendProperty or nothing.
  '''</summary>
  '''<remarks>
  ''' It is assumed that the index will be a non-negative integer that does
  ''' not exceed the current list.
  '''</remarks>
  '''<param name="Index">An integer containing the desired index.</param>
  '''<returns>The SendProperty at the given index.</returns>
  Public Default ReadOnly Property Item(ByVal Index As Int32) As SendProperty
    Get
      ' No bounds check is made here. The index is passed straight to the base list.
      Return MyBase.Item(Index)
    End Get
  End Property

  '''<summary>
  ''' This read-only property will find an instance of the
  ''' SendProperty class based on a key/id.
  ''' When an instance does not exist for the key/id it will attempt to load a
  ''' record from the database and return if one is found.  It is important
  ''' to ensure that all requests for instances of this class use this code.
  ''' It ensures that we are not creating new instances when previous 
  ''' instances already exist.
  '''</summary>
  '''<remarks>
  ''' The key is created from the following concatenated values - 
  ''' Property Name, "|", PluginGuid, "|", Account Id.
  '''</remarks>
  '''<param name="PropertyName">The value for key element - Property Name.</param>
  '''<param name="PluginGuid">The value for key element - Plugin Guid.</param>
  '''<param name="AccountId">The value for key element - Account Id.</param>
  Friend ReadOnly Property Entry(ByVal PropertyName As String, ByVal PluginGuid As Guid, ByVal AccountId As Int32) As SendProperty
    Get

      ' Declare local instance variables.
      Dim InstanceRef As SendProperty = Nothing
      ' The database is queried only when the collection has no entry for the key, so each
      ' property is loaded at most once while it stays in the collection.
      Dim GetDataResult As Result = Nothing

      ' Every exception is caught and only logged. The caller then gets Nothing or whatever
      ' instance was found before the failure.
      Try

        ' Check to see if the Send Property is in the collection.  If 
        ' not then try to retrieve the Send Property from the database.
        If Not Contains(PropertyName, PluginGuid, AccountId, InstanceRef) Then

          ' Log the fact that we first need to retrieve the Send Property.
          Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Send Property (PropertyName: {0}, PluginGuid: {1}, AccountId: {2}) is not in the collection. Attempting to retrieve the Send Property from the database.", PropertyName, PluginGuid, AccountId))

          ' Attempt to get the Send Property from the database.
          GetDataResult = SendPropertyEngine.GetInstance.GetProperty(PropertyName, PluginGuid, AccountId, InstanceRef)

          ' If we got a record then set up the instance properties and
          ' add the instance to the collection.
          If GetDataResult.Status = ResponseStatus.Success AndAlso Not InstanceRef Is Nothing Then
            ' A loaded property is added so later lookups are served from the collection.
            ' Nothing is added on a miss, so a missing property is queried again on every call.
            Add(InstanceRef)
          End If

        End If

      Catch ex As Exception

        ' Log the Failure.
        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Send Property from the collection.", ex.Message))

      End Try

      ' Return the requested instnace.  If one did not exist or could not
      ' be retrieved from the database then nothing would be returned.
      Return InstanceRef

    End Get
  End Property


#End Region

#Region " Public Methods "

  '''<summary>
  ''' This overloaded method will check to see if the collection contains an  
  ''' instance of the Send Property class based on a key/id and outputs the instance,
  ''' if it exists.
  '''</summary>
  '''<remarks>
  ''' The key is created from the following concatenated values - 
  ''' Property Name, Plugin Guid and Account Id.
  '''</remarks>
  '''<param name="PropertyName">The value for key element - Property Name.</param>
  '''<param name="PluginGuid">The value for key element - Plugin Guid.</param>
  '''<param name="AccountId">The value for key element - Account ID.</param>
  '''<param name="SendPropertyRef">SendProperty referance.</param>
  '''<returns>Boolean value indicating if the instance exists (true) or not (false).</returns>
  Public Overloads Function Contains(ByVal PropertyName As String, ByVal PluginGuid As Guid, ByVal AccountId As Integer, ByRef SendPropertyRef As SendProperty) As Boolean
    ' The key text must match what SendProperty.Key produces after its base part: the name, then
    ' "|", the upper-cased Guid, "|", and the account id. A differently formatted key never
    ' finds an existing entry.
    Return MyBase.Contains(String.Concat(PropertyName, "|", PluginGuid.ToString().ToUpper(), "|", AccountId), SendPropertyRef)
  End Function

#End Region

End Class
