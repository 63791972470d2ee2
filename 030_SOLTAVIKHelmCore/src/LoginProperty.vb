Imports SOLTAVIK.Base
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Security

#Region "LoginProperty"

''' <remarks>
''' Login Property objects correspond to the 'LoginProperty' database table.
''' </remarks>
Public NotInheritable Class LoginProperty
  Inherits HelmDataObject

  ''' <summary>
  ''' A property is identified by its name together with the owning login id, not by name alone.
  ''' </summary>
  Private Const ClassName As [String] = "LoginProperty"

  Dim _propertyName As [String]
  Dim _propertyType As DataTypeEnum
  Dim _propertyValue As [String]

  Dim _loginId As Int32

  ''' <summary>
  ''' Callers outside this assembly cannot construct a property. They obtain one through
  ''' LoginPropertyCollection.Entry or the engine.
  ''' </summary>
  Friend Sub New(ByVal PropertyName As [String], ByVal PropertyType As DataTypeEnum, _
          ByVal PropertyValue As [String], ByVal LoginId As Int32, ByVal CreationDate As DateTime, _
          ByVal LastModifiedDate As DateTime)
    MyBase.New(CreationDate, LastModifiedDate)

    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", _
          "Creating a new object instance.")

    _propertyName = PropertyName
    _propertyType = PropertyType
    _propertyValue = PropertyValue
    _loginId = LoginId

  End Sub

  ''' <summary>
  ''' Gets the login property name.
  ''' </summary>
  ''' <value>[String] : Get only</value>
  Public ReadOnly Property Name() As [String]
    Get
      Return _propertyName
    End Get
  End Property

  ''' <summary>
  ''' Gets the property data type.
  ''' </summary>
  ''' <value>DataTypeEnum: Get only</value>
  Public ReadOnly Property Type() As DataTypeEnum
    Get
      Return _propertyType
    End Get
  End Property

  ''' <summary>
  ''' Gets or sets the login property value.
  ''' </summary>
  ''' <value>[String]</value>
  ''' <remarks>
  ''' If a login property value is set with a value identical to its current value, the object 
  ''' will not be marked as dirty.
  ''' </remarks>
  Public Property Value() As [String]
    Get
      Return _propertyValue
    End Get
    Set(ByVal Value As [String])
      ' The comparison is case-sensitive, so a change of case alone counts as a change. Without
      ' the "UpdateLogin" permission the new value is dropped with no error or log, and the
      ' getter keeps returning the old value.
      If [String].Compare(Value, _propertyValue, False) <> 0 AndAlso _
            PermissionEngine.GetInstance.CheckPermission("UpdateLogin") Then
        _propertyValue = Value
        IsDirty = True
      End If
    End Set
  End Property

  ''' <summary>
  ''' Gets the login identifier.
  ''' </summary>
  ''' <value>Int32: Get only</value>
  Public ReadOnly Property LoginId() As Int32
    Get
      Return _loginId
    End Get
  End Property

  ''' <summary>
  ''' Returns the login property key.
  ''' </summary>
  Public Overrides ReadOnly Property Key() As [String]
    Get
      ' The key is the name and the login id joined by a pipe, e.g. name "Theme" and login 42
      ' give "Theme|42". LoginPropertyCollection.Contains builds the same string, so both must
      ' change together or lookups will miss.
      Return _propertyName & "|" & _loginId.ToString()
    End Get
  End Property

  ''' <summary>
  ''' Saves a login property.
  ''' </summary>
  ''' <returns>Result object</returns>
  ''' <remarks>
  ''' Calls on data management logic to 
  ''' save the login property for this login.
  ''' </remarks>
  Public Overrides Function [Save]() As Result
    Dim result As Result = Nothing

    Dim dmLoginPropertyResult As Result = Nothing

    ' Write a Debug log entry declaring entrance into the function.
    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", [String].Format("Attempting to save the Login Property {0} " & _
          "for Login Id {1}.", _propertyName, _loginId))

    ' Save the data in the new object to the database here.
    result = MyBase.Save()

    ' If the base save fails, its result is returned unchanged and storage is never touched.
    If result.Status = ResponseStatus.Success Then
      If PermissionEngine.GetInstance.CheckPermission("UpdateLogin") Then
        ' An object that is neither new nor changed reports success without a storage call. The
        ' success response is the same one used for a real save.
        If IsDirty OrElse IsNew Then
          Try
            ' The timestamp is set before the storage call and is not rolled back if that call
            ' fails or throws.
            LastModifiedDateUTC = DateTime.UtcNow
            dmLoginPropertyResult = LoginPropertyEngine.GetInstance().Save(Me)
            If dmLoginPropertyResult.Status = ResponseStatus.Success Then
              Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", [String].Format("Successfully saved Login " & _
                    "Property {0}.", _propertyName))
              result.SetResponse(ResponseStatus.Success, 7, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginSuccess", _
                    [String].Format("loginpropertyname={0}", _propertyName))
            Else
              Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", [String].Format("Failed to save Login property {0}.", _
                    _propertyName))
              result.SetResponse(ResponseStatus.Failure, 14, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginError", _
                    [String].Format("loginpropertyname={0}", _propertyName))
              ' The storage result is attached as a child so the caller can see the underlying
              ' failure.
              result.AppendChild(dmLoginPropertyResult)
            End If
          Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", [String].Format("The exception {0} occurred while " & _
                  "attempting to save the Login Property.", ex.Message))

            result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            ' The stack trace goes to AdvancedErrors, and the exception message goes only to the
            ' log.
            result.AdvancedErrors = [String].Format("The following exception occurred while attempting " & _
                  "to save the Login Property: {0}.", ex.StackTrace)
          End Try
        Else
          Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", [String].Format("No data has changed for Login Property {0}. " & _
                "A save is not required.", _propertyName))

          result.SetResponse(ResponseStatus.Success, 7, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginSuccess", _
                [String].Format("loginpropertyname={0}", _propertyName))
        End If
      Else ' Insufficient permissions
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", [String].Format("The Account Id: {0} has insufficient " & _
              "permissions to save a Login Property.", SystemSetting.CurrentLogin.AccountId))

        result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
      End If
    End If

    Return result
  End Function

  ''' <summary>
  ''' Deletes a login property.
  ''' </summary>
  ''' <returns>Result object</returns>
  ''' <remarks>
  ''' Calls on data management logic to 
  ''' delete a login property.
  ''' </remarks>
  Friend Overloads Function Delete() As Result
    Dim result As Result = Nothing
    Dim dmLoginPropertyResult As Result = Nothing

    ' Write a Debug log entry declaring entrance into the function.
    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", [String].Format("Attempting to delete the Login Property {0} " & _
          "for Login Id {1}.", _propertyName, _loginId))

    ' The base delete must succeed first; otherwise its result is returned and storage is not
    ' called.
    result = MyBase.Delete()

    If result.Status = ResponseStatus.Success Then
      Try
        ' Delete the data in the object from the database here.
        dmLoginPropertyResult = LoginPropertyEngine.GetInstance().Delete(Me)
        If dmLoginPropertyResult.Status = ResponseStatus.Success Then
          Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", [String].Format("Successfully deleted Login Property " & _
                "{0}.", Key))

          result.SetResponse(ResponseStatus.Success, 8, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginSuccess", _
                [String].Format("loginpropertyname={0}", _propertyName))

          ' IsDeleted is set only after storage confirms the delete; on failure or exception the
          ' object stays as it was.
          IsDeleted = True ' Mark the object as deleted.
        Else
          Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", [String].Format("Failed to delete Login Property {0}.", Key))

          result.SetResponse(ResponseStatus.Failure, 15, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginError", _
                [String].Format("loginpropertyname={0}", _propertyName))
          result.AppendChild(dmLoginPropertyResult)
        End If
      Catch ex As Exception
        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", [String].Format("The exception {0} occurred while " & _
              "attempting to delete the Login Property.", ex.Message))

        result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        result.AdvancedErrors = [String].Format("The following exception occurred while attempting to save " & _
              "the Account: {0}.", ex.StackTrace)
      End Try
    End If

    Return result
  End Function

End Class

#End Region

#Region "LoginPropertyCollection"

''' <remarks>
''' LoginPropertyCollection contains a collection of LoginProperty objects.
''' </remarks>
Public NotInheritable Class LoginPropertyCollection
  Inherits HelmObjectList(Of LoginProperty)

  ''' <summary>
  ''' Holds LoginProperty objects keyed by "name|loginId" and fills itself from storage on demand
  ''' through Entry.
  ''' </summary>
  Private Const ClassName As [String] = "LoginPropertyCollection"

  Friend Sub New()
    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", _
          "Creating a new object instance.")
  End Sub

#Region "Public Methods / Properties"

  ''' <summary>
  ''' Gets (by ordinal position) a particular entry within the LoginProperties collection.
  ''' </summary>
  ''' <param name="Index">The zero-based index number.</param>
  Default Public Overloads ReadOnly Property [Item](ByVal Index As Int32) As LoginProperty
    Get
      ' The index is zero-based and is passed straight to the base list.
      Return MyBase.Item(Index)
    End Get
  End Property

  ''' <summary>
  ''' Gets (by unique key) a particular entry within the LoginProperties collection.
  ''' </summary>
  ''' <param name="LoginPropertyName">The name of the Property.</param>
  ''' <param name="LoginId">The unique identifier of a Login.</param>
  Public ReadOnly Property Entry(ByVal LoginPropertyName As String, ByVal LoginId As Int32) As LoginProperty
    Get
      Dim ppLoginProperty As LoginProperty = Nothing
      Dim rResult As Result = Nothing

      Try
        ' Contains sets ppLoginProperty when the entry is already held, so storage is only read
        ' on a miss.
        If Not Contains(LoginPropertyName, LoginId, ppLoginProperty) Then
          ' The Login Property was not in the collection... attempt to get it from persistance.
          Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", [String].Format("Login Property (Name: {0}, LoginId: {1}) is " & _
                "not in the collection. Attempting to retrieve the Login Property from the database.", _
                LoginPropertyName, LoginId))

          ' A property loaded here is added to the collection, so the next lookup for the same
          ' name and login is served from memory.
          rResult = LoginPropertyEngine.GetInstance().GetLoginProperty(LoginPropertyName, LoginId, ppLoginProperty)
          ' On a failed or empty load nothing is added. The caller gets Nothing when no object
          ' was returned.
          If rResult.Status = ResponseStatus.Success AndAlso Not ppLoginProperty Is Nothing Then
            Add(ppLoginProperty)
          End If
        End If
      Catch ex As Exception
        ' Exceptions are logged and swallowed, so callers must treat a Nothing return as "not
        ' found or not loadable".
        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", [String].Format("The exception {0} occurred while " & _
              "attempting to retrieve the Login Property from the collection.", ex.Message))
      End Try

      Return ppLoginProperty
    End Get
  End Property


  ''' <summary>
  ''' Checks to see if a particular LoginProperty exists within the collection.
  ''' </summary>
  ''' <param name="LoginPropertyName">The name of the Login Property.</param>
  ''' <param name="LoginId">The ID of the Login that owns the Login Property.</param>
  ''' <param name="LoginPropertyRef">[Out] A reference to Login Property.
  ''' </param>
  ''' <returns>Boolean</returns>
  Public Overloads Function Contains(ByVal LoginPropertyName As String, _
        ByVal LoginId As Int32, ByRef LoginPropertyRef As LoginProperty) As Boolean
    ' This must match LoginProperty.Key exactly; the base lookup finds entries by that key
    ' string.
    Return MyBase.Contains(LoginPropertyName & "|" & LoginId.ToString(), LoginPropertyRef)
  End Function

#End Region

End Class

#End Region
