' Represents one method offered by a server extension, identified by the extension guid, a version
' string, a server id and a method id. Its parameters and its parent extension are not loaded up
' front: each is fetched through its engine on first read and then cached in a field. Save and
' Delete both run the base class operation first and only reach the method engine when that step
' succeeds. Delete also removes every parameter before removing the method itself.
Imports System.Text.RegularExpressions
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

''' -----------------------------------------------------------------------------
''' Namespace     : SOLTAVIK.Helm.Core
''' Class         : ServerExtensionMethod
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Object representation of a Method manifested by a Server Extension.
''' </summary>
''' -----------------------------------------------------------------------------
Public NotInheritable Class ServerExtensionMethod
   Inherits ModuleMethod


   ' the class name
   Private Const ClassName As String = "ServerExtensionMethod"


   ' a canonical version string
   Private _version As String
   ' the server id to which the enclosing extension is assigned
   Private _serverId As Integer

   ' the extension that manifests this method
   Private _serverExtension As ServerExtension = Nothing
   ' collection of parameters
   Private _parameters As ServerExtensionMethodParameterCollection = Nothing


   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' Initializes a new instance of the <see cref="ServerExtensionMethod">ServerExtensionMethod</see> class.
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Friend Sub New(ByVal extensionGuid As Guid, ByVal version As String, ByVal serverId As Integer, ByVal providerMethodId As Integer, ByVal methodName As String, ByVal friendlyName As String, ByVal isReadOnly As Boolean, ByVal creationDate As DateTime, ByVal lastModifiedDate As DateTime)
      ' The extension guid and the provider method id become the base class's ModuleGuid and
      ' MethodId, which Key and every engine call below read back.
      MyBase.New(providerMethodId, extensionGuid, methodName, friendlyName, isReadOnly, creationDate, lastModifiedDate)

      Log.Debug("SOLTAVIK.Helm.Core.dll", ServerExtensionMethod.ClassName, "Constructor", "Creating a new object instance.")

      ' Version and server id complete the identity with ModuleGuid and MethodId, and are passed
      ' unchanged to the parameter and extension engines.
      _version = version
      _serverId = serverId

   End Sub


   Friend ReadOnly Property Version() As String
      Get
         Return _version
      End Get
   End Property


   Friend ReadOnly Property ServerId() As Integer
      Get
         Return _serverId
      End Get
   End Property


   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' Gets the parameters associated with this method.
   ''' </summary>
   ''' <value>A <see cref="ServerExtensionMethodParameterCollection">ServerExtensionMethodParameterCollection</see>.</value>
   ''' -----------------------------------------------------------------------------
   Public ReadOnly Property Parameters() As ServerExtensionMethodParameterCollection
      Get
         ' The first read creates the collection and has the engine fill it for this method's
         ' guid, version, server id and method id.
         If _parameters Is Nothing Then
            _parameters = New ServerExtensionMethodParameterCollection
            ServerExtensionMethodParameterEngine.GetParameters(Me.ModuleGuid, _version, _serverId, MyBase.MethodId, _parameters)
         Else
            ' Later reads reuse the cached collection and only call Clean on it, so parameters
            ' stored after the first read are not reloaded.
            _parameters.Clean()
         End If
         Return _parameters
      End Get
   End Property


   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' Gets the parameter of the specified name.
   ''' </summary>
   ''' <param name="Name">Name of the parameter to be retrieved.</param>
   ''' <value>The specified <see cref="ServerExtensionMethodParameter">ServerExtensionMethodParameter</see>, otherwise nothing.</value>
   ''' -----------------------------------------------------------------------------
   Default Friend ReadOnly Property Parameter(ByVal Name As String) As ServerExtensionMethodParameter
      Get
         ' Linear search that goes through Parameters, so it may trigger the lazy load. The
         ' comparison is case-sensitive under the invariant culture, so "Size" does not match
         ' "size".
         Dim p As ServerExtensionMethodParameter = Nothing
         Dim found As Boolean = False
         For Each p In Parameters
            If String.Compare(p.Name, Name, False, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
               found = True
               Exit For
            End If
         Next
         ' When nothing matches, For Each leaves p holding the last element, so it has to be
         ' reset. With an empty collection p simply stays Nothing.
         If Not found Then p = Nothing
         Return p
      End Get
   End Property


   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' Gets the extension which manifests this method.
   ''' </summary>
   ''' <value>A <see cref="ServerExtension">ServerExtension</see>.</value>
   ''' -----------------------------------------------------------------------------
   Public ReadOnly Property Parent() As ServerExtension
      Get
         ' The extension is fetched once and cached. If the engine leaves it Nothing, the next
         ' read tries again.
         If _serverExtension Is Nothing Then
            ServerExtensionEngine.GetExtension(Me.ModuleGuid, Version, _serverId, _serverExtension)
         End If
         Return _serverExtension
      End Get
   End Property


   Public Overrides ReadOnly Property Key() As String
      Get
         ' For example, version "1.0", server id 3 and method id 7 give "<guid>|1.0|3|7".
         ' ModuleGuid is concatenated as the Guid's default string form.
         Return String.Concat(Me.ModuleGuid, "|", _version, "|", _serverId, "|", MethodId)
      End Get
   End Property


   Friend Sub AddParameter(ByVal Name As String, ByVal FriendlyName As String, ByVal type As String, ByVal referenceGuid As Guid, ByVal regularExpression As Regex, ByVal minimumValue As Integer, ByVal maximumValue As Integer, ByVal defaultValue As String, ByVal possibleValues As String, ByVal isRequired As Boolean, ByVal allowTagText As Boolean, ByVal permittedTags As String)
      ' One timestamp is taken so the new parameter's creation and last-modified values are
      ' identical.
      Dim now As DateTime = System.DateTime.UtcNow
      Dim parameter As ServerExtensionMethodParameter = Nothing

      Log.Debug("SOLTAVIK.Helm.Core.dll", ServerExtensionMethod.ClassName, "AddParameter", String.Format("Attempting to add Parameter {0} to Server Extension Method {1}.", Name, Key))

      ' The parameter is built with this method's guid, version and server id, which ties it to
      ' the same identity this method uses.
      parameter = New ServerExtensionMethodParameter( _
      -1, _
      -1, _
      Me.ModuleGuid, _
      _version, _
      _serverId, _
      Name, _
      FriendlyName, _
      type, _
      referenceGuid, _
      regularExpression, _
      minimumValue, _
      maximumValue, _
      defaultValue, _
      possibleValues, _
      isRequired, _
      allowTagText, _
      permittedTags, _
      now, _
      now _
      )

      ' If Parameters was never read, the stored parameters of a loaded method are loaded first
      ' so that the new parameter is added alongside them. A new method, such as one built from
      ' a remote config, has none stored and starts with an empty collection.
      If _parameters Is Nothing Then
         _parameters = New ServerExtensionMethodParameterCollection
         If Not MyBase.IsNew Then ServerExtensionMethodParameterEngine.GetParameters(Me.ModuleGuid, _version, _serverId, MyBase.MethodId, _parameters)
      End If
      ' The parameter is only added to the in-memory collection here. Nothing is persisted until a
      ' save.
      _parameters.Add(parameter)
   End Sub


   Friend Overloads Function Save() As Result
      Dim result As Result = Nothing
      ' The flags are captured before the base save, because the engine must see the new and dirty
      ' state the method had when Save was called.
      Dim wasNew As Boolean = MyBase.IsNew
      Dim wasDirty As Boolean = MyBase.IsDirty

      Log.Debug("SOLTAVIK.Helm.Core.dll", ServerExtensionMethod.ClassName, "Save", String.Format("Attempting to save the Server Extension Method {0}.", Key))

      ' The engine save runs only if the base save reports Success. Otherwise the base result is
      ' returned as it is.
      result = MyBase.Save()
      If result.Status = Response.ResponseStatus.Success Then
         Try
            ' Restores the captured flags, overriding whatever the base save set, so the engine
            ' can tell insert from update.
            MyBase.IsNew = wasNew
            MyBase.IsDirty = wasDirty
            ' On success the engine's result replaces the base result.
            result = ServerExtensionMethodEngine.GetInstance.Save(Me)
         Catch e As System.Exception
            Log.[Error]("SOLTAVIK.Helm.Core.dll", ServerExtensionMethod.ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Server Extension Method.", e.Message))
            ' On an exception the result keeps its last value, is marked Failure, and gets the
            ' stack trace in AdvancedErrors.
            result.SetResponse(Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            result.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Server Extension Method: {0}.", e.StackTrace)
         End Try
      End If

      Return result
   End Function  ' Save


   Friend Overloads Function Delete() As Result
      Dim success As Boolean = True
      Dim result As Result = Nothing
      Dim results As Result = Nothing

      ' If the base delete fails, its result is returned unchanged and no parameter or engine
      ' delete is attempted.
      result = MyBase.Delete()
      Log.Debug("SOLTAVIK.Helm.Core.dll", ServerExtensionMethod.ClassName, "Delete", String.Format("Attempting to delete the Server Extension Method (Key {0}).", Key))
      If result.Status = Response.ResponseStatus.Success Then
         Try
            ' iterate through the parameters and delete them, returning a failure if any fail
            For Each p As ServerExtensionMethodParameter In Parameters
               ' Reading Parameters here loads them from the engine if they have not been read
               ' yet.
               results = p.Delete()
               If results.Status = Response.ResponseStatus.Failure Then
                  Log.Debug("SOLTAVIK.Helm.Core.dll", ServerExtensionMethod.ClassName, "Delete", String.Format("Failed to delete Method Parameter (Method Id {0}, Parameter Name: {1}).", MethodId, p.Name))
                  success = False
                  ' Stops at the first failing parameter. Parameters deleted before it stay
                  ' deleted, and the method row is left in place.
                  Exit For
               End If
            Next
            If success Then
               ' The method itself is deleted only after every parameter delete succeeded.
               results = ServerExtensionMethodEngine.GetInstance.Delete(Me)
               If results.Status = Response.ResponseStatus.Failure Then
                  Log.Debug("SOLTAVIK.Helm.Core.dll", ServerExtensionMethod.ClassName, "Delete", String.Format("Failed to delete Method Id {0}.", MethodId))
                  success = False
               End If
            End If
            If success Then
               Log.Debug("SOLTAVIK.Helm.Core.dll", ServerExtensionMethod.ClassName, "Delete", String.Format("Successfully deleted Method (Method Id {0}, Server Extension Guid: {1}).", MethodId, ModuleGuid.ToString))
               result.SetResponse(Response.ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerExtensionMethodSuccess", String.Format("methodname={0}", Name))
               ' IsDeleted is set only when both the parameters and the method were removed.
               MyBase.IsDeleted = True
            Else
               Log.Debug("SOLTAVIK.Helm.Core.dll", ServerExtensionMethod.ClassName, "Delete", String.Format("Failed to delete Method (Method Id {0}, Server Extension Guid: {1}).", MethodId, ModuleGuid.ToString))
               result.SetResponse(Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerExtensionMethodError", String.Format("methodname={0}", Name))
               ' The child is the last failing result, either from a parameter or from the engine.
               result.AppendChild(results)
            End If
         Catch e As System.Exception
            Log.[Error]("SOLTAVIK.Helm.Core.dll", ServerExtensionMethod.ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the Server Extension Method.", e.Message))
            result.SetResponse(Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            result.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Server Extension Method: {0}.", e.StackTrace)
         End Try
      End If

      Return result
   End Function

End Class   ' ServerExtensionMethod
