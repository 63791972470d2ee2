' A list restricted to server extension methods, reached either by position or by the four-part
' identity of a method. The identity lookup also works as a cache: it checks the list by key and,
' on a miss, loads the method through the method engine and adds it. ExcludeReadOnly copies the
' non-read-only entries into a new collection through the base Filter.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

''' -----------------------------------------------------------------------------
''' Namespace     : SOLTAVIK.Helm.Core
''' Class         : ServerExtensionMethodCollection
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Specialized collection object that is limited to storing <see cref="ServerExtensionMethod">ServerExtensionMethod</see> objects.
''' </summary>
''' -----------------------------------------------------------------------------
Public NotInheritable Class ServerExtensionMethodCollection
   Inherits HelmObjectList(Of ServerExtensionMethod)

   ' the class name
   Private Const ClassName As String = "ServerExtensionMethodCollection"


   ''' <summary>
   ''' Initializes a new instance of the <see cref="ServerExtensionMethodCollection">ServerExtensionMethodCollection</see> class.
   ''' </summary>
   Friend Sub New()
      MyBase.New()

      Log.Debug("SOLTAVIK.Helm.Core.dll", ServerExtensionMethodCollection.ClassName, "Constructor", "Creating a new object instance.")
   End Sub  ' New


   Default Public Overloads ReadOnly Property Entry(ByVal Index As Integer) As ServerExtensionMethod
      Get
         Return MyBase.Item(Index)
      End Get
   End Property


   ''' <summary>
   ''' Returns Nothing when the method is neither in the list nor returned by the engine, and also
   ''' when an exception occurs.
   ''' </summary>
   Friend Default Overloads ReadOnly Property Entry(ByVal extensionGuid As Guid, ByVal extensionVersion As String, ByVal serverId As Integer, ByVal providerMethodId As Integer) As ServerExtensionMethod
      Get
         Dim method As ServerExtensionMethod = Nothing
         Dim result As Result = Nothing

         Try
            ' Contains hands back the stored instance through its ByRef argument when the key
            ' matches.
            If Not Me.Contains(extensionGuid, extensionVersion, serverId, providerMethodId, method) Then
               ' method not found in the collection,
               ' try to load it
               Log.Debug("SOLTAVIK.Helm.Core.dll", ServerExtensionMethodCollection.ClassName, "Entry", "Failed to retrieve Server Extension Method from the collection. Attempting to retrieve data from the database.")
               ' The engine fills method through its ByRef argument. A Success status with a
               ' Nothing method adds nothing.
               result = ServerExtensionMethodEngine.GetInstance.GetMethod(extensionGuid, extensionVersion, serverId, providerMethodId, method)
               If result.Status = Response.ResponseStatus.Success AndAlso Not method Is Nothing Then
                  ' Adding the loaded method means the next lookup with the same four values finds
                  ' it without calling the engine.
                  Me.Add(method)
               End If
            End If  ' not in collection
         Catch e As System.Exception
            ' Exceptions are logged and swallowed, so the caller gets whatever method held,
            ' possibly Nothing.
            Log.[Error]("SOLTAVIK.Helm.Core.dll", ServerExtensionMethodCollection.ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve a Server Extension Method from the collection.", e.Message))
         End Try

         Return method
      End Get
   End Property  ' Entry


   ''' <param name="serverExtensionMethodRef">Reference to a located <see cref="ServerExtensionMethod">ServerExtensionMethod</see>, otherwise nothing.</param>
   Private Overloads Function Contains(ByVal extensionGuid As Guid, ByVal extensionVersion As String, ByVal serverId As Integer, ByVal providerMethodId As Integer, ByRef serverExtensionMethodRef As ServerExtensionMethod) As Boolean
      ' The key is built with an upper-cased guid, for example "<GUID>|1.0|3|7" for version "1.0",
      ' server 3 and method 7.
      Return MyBase.Contains(String.Concat(extensionGuid.ToString.ToUpper, "|", extensionVersion, "|", serverId, "|", providerMethodId), serverExtensionMethodRef)
   End Function


   ''' <summary>
   ''' Filters any read only methods.
   ''' </summary>
   ''' <returns>A filtered collection.</returns>
   Public Function ExcludeReadOnly() As ServerExtensionMethodCollection
      Dim methods As New ServerExtensionMethodCollection
      Dim readOnlyFilter As New HelmCollectionFilter
      ' Matches entries whose IsReadOnly value equals the string "False".
      readOnlyFilter.Criteria.Add(New HelmCollectionFilterCriteria("IsReadOnly", FilterOperators.Equals, Boolean.FalseString))

      ' The original collection is left untouched and the matches are copied into the new one.
      Me.Filter(readOnlyFilter, methods)

      Return methods
   End Function


End Class
