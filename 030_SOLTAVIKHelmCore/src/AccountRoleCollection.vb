Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

''' <summary>
''' This class implements the Account Role object collection.
''' </summary>
Public NotInheritable Class AccountRoleCollection
    Inherits HelmObjectList(Of AccountRole)

    ''' <summary>
    ''' ClassName is passed as the class argument to every log call, so this type's entries can
    ''' be filtered in the log.
    ''' </summary>
    Private Const ClassName As String = "AccountRoleCollection"

    ''' <summary>
    ''' Creates a new instance of the class.
    ''' </summary>
    Public Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

    ''' <summary>
    ''' Gets the Account Role object from the collection at the specified index.
    ''' </summary>
    Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) As AccountRole
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Gets the Account Role object from the collection. If the requested object is not found then an attempt to retrieve the object from the 
    ''' persistence layer is performed. It is noted that this property could have some performance impact on application performance if used incorrectly. 
    ''' If the required object was not found in the collection or in the persistence layer then the returned value will be Nothing.
    ''' If the method experienced an exception then the value will be Nothing.
    ''' </summary>
    Public ReadOnly Property Entry(ByVal AccountRoleId As Integer) As AccountRole
        Get
            Dim resultObject As AccountRole = Nothing
            Dim outcome As Result = Nothing

            Try
                ' The cache is checked first. On a miss the role is loaded from the database
                ' and added, so later Entry calls for the same id need no query. A role that
                ' is not found, or an exception, yields Nothing. Exceptions are only logged.
                If Not (Contains(AccountRoleId, resultObject)) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Account Role Id {0} is not in the collection. Attempting to retrieve the Account Role from the database.", AccountRoleId))

                    outcome = AccountRoleEngine.GetInstance.GetAccountRole(AccountRoleId, resultObject)

                    If (outcome.Status = Response.ResponseStatus.Success) AndAlso (Not (resultObject Is Nothing)) Then
                        Me.Add(resultObject)
                    End If

                End If

            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Account Role Id {1} from the collection.", ex.Message, AccountRoleId))
            End Try

            Return resultObject
        End Get
    End Property

    ''' <summary>
    ''' Checks if Account Role object is contained in the collection.
    ''' </summary>
    ''' <param name="AccountRoleRef">If the Account Role was found then the object will be returned in this parameter. If the object was not found then the value will be Nothing.</param>
    Public Overloads Function Contains(ByVal AccountRoleId As Integer, ByRef AccountRoleRef As AccountRole) As Boolean
        ' Roles are keyed by AccountRoleId.ToString, the same string AccountRole.Key returns.
        Return MyBase.Contains(AccountRoleId.ToString, AccountRoleRef)
    End Function

    ''' <summary>
    ''' Gets an Account Role object by matching the Name property.
    ''' </summary>
    Public Function GetByName(ByVal Name As String) As AccountRole
        Dim nameFilter As New HelmCollectionFilter
        Dim resultCollection As New AccountRoleCollection

        ' The comparison is IsEqualTo on Name. When several roles share a name, only the first
        ' match is returned.
        nameFilter.Criteria.Add(New HelmCollectionFilterCriteria("Name", FilterOperators.IsEqualTo, Name))

        Me.Filter(nameFilter, resultCollection)

        'If the account role exists then there should only be a single entry in the resultCollection.
        If resultCollection.Count = 0 Then
            Return Nothing
        End If
        Return resultCollection(0)

    End Function

    ''' <summary>
    ''' Retrieves the list of predefined account role templates.
    ''' </summary>
    Public Shared Function GetPredefinedRoles() As AccountRoleCollection

        Dim outcome As Result = Nothing
        Dim installationPath As String = SOLTAVIK.Registry.RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "InstallationPath".TrimEnd("\"c))
        ' templates.xml is expected directly inside the installation folder read from the
        ' registry.
        Dim xmlFile As New IO.FileInfo(installationPath & "\" & "templates.xml")
        Dim fs As IO.FileStream = Nothing
        Dim reader As Xml.XmlReader = Nothing
        Dim xmlSettings As Xml.XmlReaderSettings = Nothing
        Dim accountRoleRef As AccountRole = Nothing
        Dim resultCollection As New AccountRoleCollection
        Dim allPermissions As PermissionCollection = Nothing
        ' Each template role gets a temporary id counting up from Integer.MinValue, giving
        ' -2147483648, then -2147483647 and so on. Keys stay distinct within the returned
        ' collection and never equal -1.
        Dim tempAccountRoleId As Integer = Integer.MinValue

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetPredefinedRoles", "Attempting retrieve Predefined Account Roles.")

        ' A missing file returns an empty collection without logging an error.
        If xmlFile.Exists Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetPredefinedRoles", String.Format("Attempting open file {0}.", xmlFile.FullName))
            'Read and load the predefined account roles from the templates file.
            fs = xmlFile.Open(IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            ' The file was opened with FileShare.Read, so other readers can open templates.xml
            ' but nothing can write it until the Finally block closes it.
            Try

                xmlSettings = New Xml.XmlReaderSettings
                ' Ignoring comments and whitespace leaves only elements for ReadToDescendant
                ' and ReadToNextSibling to walk.
                xmlSettings.IgnoreComments = True
                xmlSettings.IgnoreWhitespace = True

                reader = Xml.XmlReader.Create(fs, xmlSettings)

                ' The expected path is templates, account, roles, role, permissions,
                ' permission. If any level is absent, the collection comes back empty.
                If reader.ReadToDescendant("templates") AndAlso _
                    reader.ReadToDescendant("account") AndAlso _
                    reader.ReadToDescendant("roles") Then

                    If reader.ReadToDescendant("role") Then
                        Do
                            ' friendly_name and description pass through translation. The
                            ' untranslated name attribute becomes the Template, and every
                            ' template is public.
                            accountRoleRef = New AccountRole(tempAccountRoleId, Structures.VoidValue.VoidInteger, _
                                SOLTAVIK.Base.TranslationEngine.GetInstance().Translation.Translate(reader.GetAttribute("friendly_name")), _
                                SOLTAVIK.Base.TranslationEngine.GetInstance().Translation.Translate(reader.GetAttribute("description")), True, reader.GetAttribute("name"), _
                                DateTime.UtcNow, DateTime.UtcNow)

                            ' A role is added only if it has at least one permission element.
                            ' Roles without one are skipped.
                            If reader.ReadToDescendant("permissions") AndAlso reader.ReadToDescendant("permission") Then
                                'Add all permissions to the new Account Role object.
                                If allPermissions Is Nothing Then
                                    allPermissions = New PermissionCollection
                                    outcome = PermissionEngine.GetInstance.GetPermissions(allPermissions)
                                    If outcome.Status = ResponseStatus.Failure Then
                                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetPredefinedRoles", "Failed to read the Permissions.")
                                    End If
                                End If

                                Do
                                    'Retrieve the permission object and add it to the role.
                                    accountRoleRef.Permissions.Add(allPermissions.GetByName(reader.GetAttribute("name")))
                                Loop While reader.ReadToNextSibling("permission")

                                resultCollection.Add(accountRoleRef)
                                reader.ReadEndElement()
                            End If

                            ' The id advances for every role element, including skipped ones,
                            ' so the ids in the result can have gaps.
                            tempAccountRoleId += 1

                        Loop While reader.ReadToNextSibling("role")
                        reader.ReadEndElement()
                    End If
                End If

            Catch ex As Exception
                ' Roles read before the exception stay in the returned collection.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetPredefinedRoles", String.Format("The exception {0} occurred while attempting to retrieve Predefined Account Roles.", ex.Message))
            Finally
                reader.Close()
                fs.Close()
                fs.Dispose()
            End Try
        End If

        Return resultCollection

    End Function

End Class
