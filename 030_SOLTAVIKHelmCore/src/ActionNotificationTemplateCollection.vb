''' <summary>
''' The action notification template collection class.
''' </summary>
Public NotInheritable Class ActionNotificationTemplateCollection
    Inherits SOLTAVIK.Base.HelmObjectList(Of ActionNotificationTemplate)

#Region "Class Constants"

    ' Constants representing class name.
    Private Const ClassName As String = "ActionNotificationTemplateCollection"

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Default constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Default collection property, retrieves via index.
    ''' </summary>
    ''' <param name="Index">Index into the collection.</param>
    ''' <returns>An ActionNotificationTemplate object on successful retrieval
    ''' and Nothing on failure.</returns>
    Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As ActionNotificationTemplate
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Entry property, retrieves the action notification template from the database if it is not already within the
    ''' collection.
    ''' </summary>
    ''' <returns>A ActionNotificationTemplate object on success and Nothing</returns>
    Public ReadOnly Property Entry(ByVal ActionNotificationTemplateId As Integer) As ActionNotificationTemplate
        Get
            Dim oActionNotificationTemplate As ActionNotificationTemplate = Nothing
            Dim oResult As SOLTAVIK.Helm.Response.Result = Nothing

            Try
                ' Does the Action Notification Template exist within the collection?
                If (Not Me.Contains(ActionNotificationTemplateId, oActionNotificationTemplate)) Then
                    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                                   ClassName, _
                                                   "Entry", _
                                                   String.Format("Action Notification Template Id {0} is not in the collection." & _
                                                                  " Attempting to retrieve the Action Notification Template" & _
                                                                  " from the database.", _
                                                                  ActionNotificationTemplateId))

                    ' On a miss the template is loaded from the database. It is cached only when
                    ' the load reports Success and returns an object, so a failed lookup is
                    ' retried on the next call.
                    oResult = ActionNotificationTemplateEngine.GetInstance.GetActionNotificationTemplate(ActionNotificationTemplateId, _
                                                                                                         oActionNotificationTemplate)

                    ' Was the retrieval successful?
                    If (oResult.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success And Not (oActionNotificationTemplate Is Nothing)) Then
                        ' Yes, add to the collection.
                        Me.Add(oActionNotificationTemplate)
                    End If
                End If

            Catch ex As Exception
                ' Exceptions are logged and swallowed. The caller gets whatever the reference held
                ' at that point, which may be Nothing, so callers must test for Nothing instead of
                ' catching.
                SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", _
                                               ClassName, _
                                               "Entry", _
                                               String.Format("The exception {0} occurred while attempting to retrieve the Action" & _
                                                             " Notification Template (Action Notification Template Id {1}) from the" & _
                                                             " collection.", _
                                                             ex.Message, _
                                                             ActionNotificationTemplateId))
            End Try
            ' A template the engine returned alongside a non-success status is still handed back
            ' here, just not cached.
            Return oActionNotificationTemplate
        End Get
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Checks whether the specified action notification template exists within the collection.
    ''' </summary>
    ''' <param name="Description">Description of the action notification template.</param>
    ''' <returns>True if it exists and False otherwise.</returns>
    Public Function Exists(ByVal Description As String) As Boolean
        Dim bResult As Boolean = False

        For Each oActionNotificationTemplate As ActionNotificationTemplate In Me
            ' The argument is matched against each template's Description property, ignoring case under
            ' the invariant culture. The first match ends the loop, and an empty collection gives
            ' False.
            If (String.Compare(oActionNotificationTemplate.Description, _
            Description, True, Globalization.CultureInfo.InvariantCulture) = 0) Then
                bResult = True
                Exit For
            End If
        Next
        Return bResult
    End Function

    ''' <summary>
    ''' Check whether an action notification template exists within the collection.
    ''' </summary>
    ''' <param name="ActionNotificationTemplateId">The id of the action notification template.</param>
    ''' <param name="ActionNotificationTemplateRef">Out parameter, a reference to the action notification template 
    ''' on success, Nothing if not found.</param>
    ''' <returns>True on success and False on failure.</returns>
    Friend Overloads Function Contains(ByVal ActionNotificationTemplateId As Integer, _
                                       ByRef ActionNotificationTemplateRef As ActionNotificationTemplate) As Boolean
        ' The base list is searched by the string form of the id, so 42 is looked up as "42".
        Return MyBase.Contains(ActionNotificationTemplateId.ToString, ActionNotificationTemplateRef)
    End Function

    ''' <summary>
    ''' Check whether an action notification template exists within the collection.
    ''' </summary>
    ''' <param name="Description">The name of the action notification template.</param>
    ''' <param name="ActionName">The name of the action.</param>
    ''' <param name="ActionNotificationTemplateRef">Out parameter, a reference to the action notification template 
    ''' on success, Nothing if not found.</param>
    ''' <returns>True on success and False on failure.</returns>
    Friend Overloads Function Contains(ByVal Description As String, _
                                       ByVal ActionName As String, _
                                       ByRef ActionNotificationTemplateRef As ActionNotificationTemplate) As Boolean

        ' Create the return object.
        Dim oCollection As New ActionNotificationTemplateCollection

        ' Create the filter object.
        Dim oFilter As New SOLTAVIK.Base.HelmCollectionFilter

        ' Create flag.
        Dim bExists As Boolean = False

        ' Both the description and the action name go into one filter. The second criterion
        ' narrows the search to templates of that action.
        oFilter.Criteria.Add(New SOLTAVIK.Base.HelmCollectionFilterCriteria("Description", SOLTAVIK.Base.FilterOperators.Equals, Description))
        oFilter.Criteria.Add(New SOLTAVIK.Base.HelmCollectionFilterCriteria("Action", SOLTAVIK.Base.FilterOperators.Equals, ActionName))

        Me.Filter(oFilter, oCollection)

        ' Only the first filtered template is returned. When nothing matches, the ByRef argument
        ' is left as the caller passed it rather than being reset to Nothing.
        If (oCollection.Count <> 0) Then
            ActionNotificationTemplateRef = oCollection.Item(0)
            bExists = True
        End If

        Return bExists
    End Function

    ''' <summary>
    ''' Returns those action notification templates that relate to the specified action.
    ''' </summary>
    ''' <param name="Name">Name of the action.</param>
    ''' <returns>A new collection object.</returns>
    Public Function GetAction(ByVal Name As String) As ActionNotificationTemplateCollection
        ' Create the return object.
        Dim oCollection As New ActionNotificationTemplateCollection

        ' Create the filter object.
        Dim oFilter As New SOLTAVIK.Base.HelmCollectionFilter

        ' The action name is passed to the filter unchanged. Each call builds a new collection,
        ' which is empty when no template matches.
        oFilter.Criteria.Add(New SOLTAVIK.Base.HelmCollectionFilterCriteria("Action", SOLTAVIK.Base.FilterOperators.Equals, Name))

        Me.Filter(oFilter, oCollection)

        Return oCollection
    End Function

    ''' <summary>
    ''' Returns those action notification templates that are enabled
    ''' </summary>
    ''' <returns>A new collection object.</returns>
    Public Function GetEnabled() As ActionNotificationTemplateCollection
        ' Create the return object.
        Dim oCollection As New ActionNotificationTemplateCollection

        ' Create the filter object.
        Dim oFilter As New SOLTAVIK.Base.HelmCollectionFilter

        ' The filter value is the string Boolean.TrueString, so IsEnabled is matched against
        ' "True" rather than a Boolean.
        oFilter.Criteria.Add(New SOLTAVIK.Base.HelmCollectionFilterCriteria("IsEnabled", SOLTAVIK.Base.FilterOperators.Equals, Boolean.TrueString))

        ' The result is a new collection on every call. Changing which templates it holds does not
        ' add to or remove from this collection.
        Me.Filter(oFilter, oCollection)

        Return oCollection
    End Function

#End Region

End Class
