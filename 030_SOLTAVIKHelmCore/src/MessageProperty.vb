' Represents one message property, a string value identified by property name, plugin GUID and
' template id, along with a collection that caches such properties and loads missing ones on
' demand. MessageProperty holds the data and checks the UpdateMessage permission on edits, saves
' and deletes, while MessagePropertyEngine does the database work. Save and Delete first run the
' base class logic, then the permission check, then the engine call, and fold every outcome into
' the single Result returned by the base class. The collection's Entry looks objects up by the
' same pipe-separated string that Key produces and asks the engine for the row only on a miss.
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Security

#Region " Data Classes "

''' <summary>
''' Only the name, plugin GUID and template id identify a property and none of them can change after
''' construction; Value is the one settable member, and changing it is what marks the object dirty.
''' </summary>
Public NotInheritable Class MessageProperty
    Inherits HelmDataObject

    Private Const ClassName As String = "MessageProperty"

#Region " Member Variables "

    Private _propertyName As String
    Private _pluginGuid As Guid = Nothing
    Private _templateId As Integer
    Private _propertyValue As String

#End Region ' Member Variables

#Region " Constructor "

    ''' <summary>
    ''' Friend, so objects come from the engine, either freshly built by Create or rebuilt from a
    ''' database row; the dates go to the base class, and this constructor sets neither IsNew nor
    ''' IsDirty, which Create and the Value setter handle themselves.
    ''' </summary>
    Friend Sub New(ByVal PropertyName As String, _
                   ByVal PluginGuid As Guid, _
                   ByVal TemplateId As Integer, _
                   ByVal PropertyValue As String, _
                   ByVal CreationDate As Date, _
                   ByVal LastModifiedDate As Date)

        MyBase.New(CreationDate, LastModifiedDate)

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        _propertyName = PropertyName
        _pluginGuid = PluginGuid
        _templateId = TemplateId
        _propertyValue = PropertyValue

    End Sub

#End Region ' Constructor

#Region " Public Members "

    Public ReadOnly Property Name() As String
        Get
            Return _propertyName
        End Get
    End Property

    Public ReadOnly Property PluginGuid() As Guid
        Get
            Return _pluginGuid
        End Get
    End Property

    Public ReadOnly Property TemplateId() As Integer
        Get
            Return _templateId
        End Get
    End Property

    ''' <summary>
    ''' A write takes effect only when the new text differs under a case-sensitive comparison and
    ''' the current login holds UpdateMessage; otherwise it is dropped with no error, so the setter
    ''' gives no sign of whether it applied. For example, replacing "Hello" with "hello" counts as a
    ''' change and sets IsDirty, while assigning "Hello" again leaves the object clean.
    ''' </summary>
    Public Property Value() As String
        Get
            Return _propertyValue
        End Get
        Set(ByVal value As String)
            If Not String.Compare(value, _propertyValue, False) = 0 AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateMessage") Then
                Me.IsDirty = True
                _propertyValue = value
            End If
        End Set
    End Property

#End Region ' Public Members

#Region " Overridden Members "

    ''' <summary>
    ''' Joins the three identifying fields with "|" and upper-cases the GUID text, so a property
    ''' named "Subject" with template id 5 yields "Subject|" followed by the upper-case GUID and
    ''' "|5". MessagePropertyCollection.Contains builds the same string, so the two formats must
    ''' change together.
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            Return _propertyName & "|" & _pluginGuid.ToString.ToUpper & "|" & _templateId
        End Get
    End Property

    ''' <summary>
    ''' If the base Save does not succeed, its Result is returned untouched; otherwise that same
    ''' Result object is overwritten with this method's outcome. Only a new or dirty object reaches
    ''' the engine, and an unchanged one still reports success without any database call.
    ''' </summary>
    Public Overrides Function Save() As Result

        Dim result As Result = Nothing
        Dim viewResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
            String.Format("Attempting to save the Message Property {0}.", Key))

        ' Call the base class first
        result = MyBase.Save()

        If result.Status = ResponseStatus.Success Then

            ' A new object built by the engine's Create never passes through the Value setter, so
            ' this check is what guards the insert path as well as updates.
            If PermissionEngine.GetInstance.CheckPermission("UpdateMessage") Then

                If Me.IsDirty OrElse Me.IsNew Then

                    Try
                        ' Stamped before the engine call because the engine's update path writes
                        ' the LastModifiedDateUTC ticks to the database; the insert path writes
                        ' the creation ticks instead.
                        Me.LastModifiedDateUTC = Date.UtcNow

                        ' Any exception raised during the engine call, including non-SQL ones that
                        ' the engine itself lets through, ends in the Catch below and becomes a
                        ' Generic failure.
                        viewResult = MessagePropertyEngine.GetInstance.Save(Me)

                        If viewResult.Status = ResponseStatus.Success Then

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                String.Format("Successfully saved Message Property {0}.", Key))

                            result.SetResponse( _
                                    ResponseStatus.Success, _
                                    1, _
                                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                    "MessageSuccess", _
                                    String.Format("propertyname={0}", _propertyName))

                        Else

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                String.Format("Failed to save Message Property {0}.", Key))

                            result.SetResponse( _
                                    ResponseStatus.Failure, _
                                    1, _
                                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                    "MessageError", _
                                    String.Format("propertyname={0}", _propertyName))

                            ' The engine's own Result is kept as a child so that its details reach
                            ' the caller alongside this higher-level failure.
                            result.AppendChild(viewResult)

                        End If

                    Catch ex As Exception

                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                            String.Format("The exception {0} occurred while attempting to save the Message Property.", ex.Message))

                        result.SetResponse( _
                                ResponseStatus.Failure, _
                                1, _
                                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                "Generic")

                        ' Only the stack trace goes into AdvancedErrors; the exception message
                        ' itself is written to the log above.
                        result.AdvancedErrors = _
                            String.Format("The following exception occurred while attempting to save the Message Property: {0}.", ex.StackTrace)
                    End Try

                Else

                    ' No data needed to be saved.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                        String.Format("No data has changed for Message Property {0}. A save is not required.", Key))

                    result.SetResponse( _
                            ResponseStatus.Success, _
                            1, _
                            "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                            "MessageSuccess", _
                            String.Format("propertyname={0}", _propertyName))

                End If

            Else

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                    String.Format("The Account Id: {0} has insufficient permissions to save a Message Property.", SystemSetting.CurrentLogin.AccountId))

                result.SetResponse( _
                        ResponseStatus.Failure, _
                        1, _
                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                        "SecurityError")

            End If

        End If

        Return result

    End Function

    ''' <summary>
    ''' Has the same shape as Save but no new-or-dirty gate: the engine delete runs whenever the
    ''' base Delete succeeds and the permission holds. IsDeleted is set only after the engine
    ''' reports success, so a failed delete leaves the object's state unchanged.
    ''' </summary>
    Public Overrides Function Delete() As SOLTAVIK.Helm.Response.Result

        Dim result As Result = Nothing
        Dim deleteResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
            String.Format("Attempting to delete the Message Property {0}.", Key))

        ' Call the base class first
        result = MyBase.Delete()

        If result.Status = ResponseStatus.Success Then

            If PermissionEngine.GetInstance.CheckPermission("UpdateMessage") Then

                Try
                    deleteResult = MessagePropertyEngine.GetInstance.Delete(Me)

                    If deleteResult.Status = ResponseStatus.Success Then

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                            String.Format("Successfully deleted Message Property {0}.", Key))

                        result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "MessageSuccess", String.Format("propertyname={0}", _propertyName))
                        Me.IsDeleted = True

                    Else

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                            String.Format("Failed to delete Message Property {0}.", Key))

                        result.SetResponse(ResponseStatus.Failure, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "MessageError", String.Format("propertyname={0}", _propertyName))

                    End If

                Catch ex As Exception

                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                        String.Format("The exception {0} occurred while attempting to delete the Account.", ex.Message))

                    result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    result.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Account: {0}.", ex.StackTrace)
                End Try

            Else

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                    String.Format("The Account Id: {0} has insufficient permissions to delete an Account.", SystemSetting.CurrentLogin.AccountId))

                result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")

            End If

        End If

        Return result

    End Function

#End Region ' Overridden Members

End Class

''' <summary>
''' Caches MessageProperty objects; the constructor is Friend, so only code in this assembly creates
''' collections.
''' </summary>
Public NotInheritable Class MessagePropertyCollection
    Inherits SOLTAVIK.Base.HelmObjectList(Of MessageProperty)

    Private Const ClassName As String = "MessagePropertyCollection"

#Region " Constructor "

    Friend Sub New()

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

    End Sub

#End Region ' Constructor

#Region " Plugin Collection Interface "

    Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As MessageProperty
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Returns the cached object when one matches; on a miss it asks the engine for the row and
    ''' caches the object only if the engine succeeded and actually produced one. Exceptions are
    ''' logged and swallowed here, so callers must allow for Nothing, which comes back whenever no
    ''' object was found or assigned.
    ''' </summary>
    Public ReadOnly Property Entry(ByVal PropertyName As String, ByVal PluginGuid As Guid, ByVal TemplateId As Integer) As MessageProperty
        Get

            Dim messageProperty As MessageProperty = Nothing
            Dim result As New Result

            Try

                If Not Me.Contains(PropertyName, PluginGuid, TemplateId, messageProperty) Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", _
                        String.Format("Message Property (Name: {0}, PluginGuid: {1}, Template Id {2}) is not in the collection. Attempting to retrieve the Message Property from the database.", PropertyName, PluginGuid.ToString, TemplateId))

                    result = MessagePropertyEngine.GetInstance.GetProperty(PropertyName, PluginGuid, TemplateId, messageProperty)

                    ' The engine reports Success even when no row matched, so the null test is
                    ' what keeps an empty lookup out of the collection.
                    If result.Status = ResponseStatus.Success AndAlso Not messageProperty Is Nothing Then
                        Me.Add(messageProperty)
                    End If

                End If

            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", _
                    String.Format("The exception {0} occurred while attempting to retrieve the Message Property from the collection.", ex.Message))
            End Try

            Return messageProperty

        End Get
    End Property

    ''' <summary>
    ''' The lookup string is built exactly as MessageProperty.Key builds it, so changing one format
    ''' without the other would make this string differ from the keys of the objects already held.
    ''' </summary>
    Public Function Contains(ByVal PropertyName As String, ByVal PluginGuid As Guid, ByVal TemplateId As Integer, ByRef MessagePropertyRef As MessageProperty) As Boolean
        Return MyBase.Contains(PropertyName & "|" & PluginGuid.ToString.ToUpper & "|" & TemplateId, MessagePropertyRef)
    End Function

#End Region ' Plugin Collection Interface

End Class

#End Region ' Data Classes
