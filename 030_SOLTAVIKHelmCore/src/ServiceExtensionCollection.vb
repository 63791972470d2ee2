Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

''' <summary>
''' A collection of <see cref="ServiceExtension">Service Extensions</see>.
''' </summary>
Public NotInheritable Class ServiceExtensionCollection
  Inherits HelmObjectList(Of ServiceExtension)

#Region "Class Members"

  ' The name of this class (used when logging).
  Private Const ClassName As String = "ServiceExtensionCollection"

#End Region

#Region "Constructors/Finalizers"

  ''' <summary>
  ''' Creates a new instance.
  ''' </summary>
  Public Sub New()

    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

  End Sub

#End Region

#Region "List(Of) Overrides"

  ''' <summary>
  ''' Gets the Service Extension at the specified position in the <see cref="ServiceExtensionCollection" />.
  ''' </summary>
  ''' <value>The element to return.</value>
  ''' <returns>The <see cref="ServiceExtension" /> at the specified position in the <see cref="ServiceExtensionCollection" />.</returns>
  Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As ServiceExtension
    Get
      Return MyBase.Item(Index)
    End Get
  End Property

#End Region

#Region "Public Properties"

  ''' <summary>
  ''' Gets a <see cref="ServiceExtension" /> from the collection via its Extension Identifier.
  ''' </summary>
  ''' <value>The ExtensionId of the Service Extension.</value>
  ''' <returns>The <see cref="ServiceExtension" /> associated with <paramref name="ExtensionId" /> if found in the <see cref="ServiceExtensionCollection" />; otherwise, nothing.</returns>
  Public ReadOnly Property Entry(ByVal ExtensionId As Integer) As ServiceExtension
    Get
      ' Starts as Nothing so that a miss in both the collection and the database returns
      ' Nothing.
      Dim TheExtension As ServiceExtension = Nothing
      Dim Result As Result = Nothing
      Try
        ' Only a miss in memory goes to the database, so each Id is fetched at most once after
        ' it has been cached.
        If Me.Contains(ExtensionId, TheExtension) = False Then
          Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Service Extension Id {0} is not in the collection. Attempting to retrieve the Service Extension from the database.", ExtensionId))
          Result = ServiceExtensionEngine.GetInstance.GetExtension(ExtensionId, TheExtension)
          ' Only a successful lookup that produced an object is cached; a failed or empty result
          ' is not added, so the next call for that Id tries the database again.
          If Result.Status = ResponseStatus.Success AndAlso TheExtension IsNot Nothing Then
            Me.Add(TheExtension)
          End If
        End If
      Catch ex As System.Exception
        ' Errors are logged and swallowed rather than rethrown, so callers must treat a Nothing
        ' return as "not found or failed".
        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Service Extension Id {1} from the collection.", ex.Message, ExtensionId))
      End Try
      ' This is returned even when the database status was not Success, so the caller gets
      ' whatever GetExtension left in it.
      Return TheExtension
    End Get
  End Property

  ''' <summary>
  ''' Returns the installation status of all of the <see cref="ServiceExtension">Service Extension(s)</see> in the <see cref="ServiceExtensionCollection" />.
  ''' </summary>
  ''' <value>True if all of the <see cref="ServiceExtension">Service Extension(s)</see> in the <see cref="ServiceExtensionCollection" /> are reporting as installed; otherwise false.</value>
  Public ReadOnly Property IsInstalled() As Boolean
    Get
      ' Starts True, so an empty collection reports as installed.
      Dim Installed As Boolean = True
      For Each Item As ServiceExtension In Me
        If Item.IsInstalled = False Then
          Installed = False
          ' One extension that is not installed decides the result, so the rest are not checked.
          Exit For
        End If
      Next
      Return Installed
    End Get
  End Property

#End Region

#Region "Service Extensions"

  ''' <summary>
  ''' Returns whether or not the <see cref="ServiceExtensionCollection" /> contains a <see cref="ServiceExtension">Service Extension</see> with the specified Extension Identifier and returns the <see cref="ServiceExtension">Service Extension</see>.
  ''' </summary>
  ''' <param name="ExtensionId">The Extension Identifier used to find the <see cref="ServiceExtension">Service Extension</see>.</param>
  ''' <param name="ServiceExtensionRef">The <see cref="ServiceExtension">Service Extension</see> that was found, else Nothing is returned.</param>
  ''' <returns>True if the <see cref="ServiceExtensionCollection" /> contains <see cref="ServiceExtension">Service Extension</see>; else false.</returns>
  Public Overloads Function Contains(ByVal ExtensionId As Integer, ByRef ServiceExtensionRef As ServiceExtension) As Boolean
    ' The base lookup is keyed by the Id's string form; for example, Id 42 is looked up as "42".
    Return MyBase.Contains(ExtensionId.ToString, ServiceExtensionRef)
  End Function

  ''' <summary>
  ''' Returns whether or not the <see cref="ServiceExtensionCollection" /> contains a <see cref="ServiceExtension">Service Extension</see> with the specified provider and version.
  ''' </summary>
  ''' <param name="ProviderGuid">The <see cref="ServiceExtension">Service Extension's</see> Provider Identifier.</param>
  ''' <param name="Version">The <see cref="ServiceExtension">Service Extension's</see> version.</param>
  ''' <returns>True if the <see cref="ServiceExtensionCollection" /> contains <see cref="ServiceExtension">Service Extension</see>; else false.</returns>
  Friend Overloads Function Contains(ByVal ProviderGuid As System.Guid, ByVal Version As String, ByRef ServiceExtensionRef As ServiceExtension) As Boolean
    ' ServiceExtensionRef is only assigned on a match; when nothing matches it keeps the value
    ' the caller passed in.
    Dim bFoundInCollection As Boolean = False
    For Each Extension As ServiceExtension In Me
      ' Both provider and version must match; when several entries match, the first one in list
      ' order is returned.
      If Extension.ProviderGuid.CompareTo(ProviderGuid) = 0 AndAlso Extension.Version = Version Then
        bFoundInCollection = True
        ServiceExtensionRef = Extension
        Exit For
      End If
    Next
    Return bFoundInCollection
  End Function

  ''' <summary>
  ''' Returns whether or not the <see cref="ServiceExtensionCollection" /> contains a <see cref="ServiceExtension">Service Extension</see> with the specified provider and version.
  ''' </summary>
  ''' <param name="ProviderGuid">The <see cref="ServiceExtension">Service Extension's</see> Provider Identifier.</param>
  ''' <param name="Version">The <see cref="ServiceExtension">Service Extension's</see> version.</param>
  ''' <returns>True if the <see cref="ServiceExtensionCollection" /> contains <see cref="ServiceExtension">Service Extension</see>; else false.</returns>
  Public Overloads Function Contains(ByVal ProviderGuid As System.Guid, ByVal Version As String) As Boolean
    Dim bFoundInCollection As Boolean = False
    For Each Extension As ServiceExtension In Me
      If Extension.ProviderGuid.CompareTo(ProviderGuid) = 0 AndAlso Extension.Version = Version Then
        bFoundInCollection = True
        Exit For
      End If
    Next
    Return bFoundInCollection
  End Function

  ''' <summary>
  ''' Returns whether or not the <see cref="ServiceExtensionCollection" /> contains a <see cref="ServiceExtension">Service Extension</see> with the specified provider and returns the <see cref="ServiceExtension">Service Extension</see>.
  ''' </summary>
  ''' <param name="ProviderGuid">The <see cref="ServiceExtension">Service Extension's</see> Provider Identifier.</param>
  ''' <param name="ServiceExtensionRef">The <see cref="ServiceExtension">Service Extension</see> that was found, else Nothing is returned.</param>
  ''' <returns>True if the <see cref="ServiceExtensionCollection" /> contains <see cref="ServiceExtension">Service Extension</see>; else false.</returns>
  Public Overloads Function Contains(ByVal ProviderGuid As System.Guid, ByRef ServiceExtensionRef As ServiceExtension) As Boolean
    ' ServiceExtensionRef is only assigned on a match; when nothing matches it keeps the value
    ' the caller passed in.
    Dim bFoundInCollection As Boolean = False
    For Each Extension As ServiceExtension In Me
      ' Version is ignored here, so with several versions of one provider the first in list
      ' order is returned.
      If Extension.ProviderGuid.CompareTo(ProviderGuid) = 0 Then
        ServiceExtensionRef = Extension
        bFoundInCollection = True
        Exit For
      End If
    Next
    Return bFoundInCollection
  End Function

#End Region

End Class
