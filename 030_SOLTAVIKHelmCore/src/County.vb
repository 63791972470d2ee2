' Represents one county, identified by its own code plus the code of the country it belongs to.
' Its creation and last-modified dates are handed to the HelmDataObject base. Only the name can
' change after construction, and the change counts only when the value really differs and the
' caller holds the update permission. Save and Delete first run the base check, then the
' permission check, then hand the work to CountyEngine. The engine's outcome is wrapped in a
' Result for the caller. Key joins the two codes with "|", the same form CountyCollection.Contains
' builds for its lookups.
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

Public NotInheritable Class County
    Inherits HelmDataObject

#Region "Declarations"

    Private Const ClassName As String = "County"

#End Region

#Region "Declarations (Private)"

    ''' <summary>
    ''' The two codes are set only in the constructor and exposed read-only, so a county's identity,
    ''' and therefore its Key, is fixed for the object's lifetime.
    ''' </summary>
    Dim _countyCode As String
    Dim _countryCode As String
    Dim _name As String

#End Region

#Region "Constructors (Friend)"

    ''' <summary>
    ''' Friend, so counties are created only inside this assembly, typically by the engine reading
    ''' rows. The codes and name are stored as given, with no validation.
    ''' </summary>
    Friend Sub New(ByVal CountyCode As String, _
            ByVal CountryCode As String, ByVal Name As String, _
            ByVal CreationDate As DateTime, _
            ByVal LastModifiedDate As DateTime)

        MyBase.New(CreationDate, LastModifiedDate)

        'Write a debug line to indicate the class was instantiated successfully
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        _countyCode = CountyCode
        _countryCode = CountryCode

        _name = Name

    End Sub

#End Region

#Region "Properties (Public)"

    ''' <summary>
    ''' Forms the first half of Key and is passed to CountyEngine through Me during Save and Delete.
    ''' </summary>
    Public ReadOnly Property CountyCode() As String
        Get
            Return _countyCode
        End Get
    End Property

    Public ReadOnly Property CountryCode() As String
        Get
            Return _countryCode
        End Get
    End Property

    ''' <summary>
    ''' The setter gives no feedback: if the permission check fails, or the value matches the
    ''' current name, the assignment is silently ignored.
    ''' </summary>
    Public Property Name() As String
        Get
            ' Returns the in-memory value, which may hold an unsaved change until Save succeeds.
            Return _name
        End Get
        Set(ByVal Value As String)
            'Verify there is actually a change
            If String.Compare(Value, _name, _
                False, Globalization.CultureInfo.InvariantCulture) <> 0 AndAlso _
                PermissionEngine.GetInstance().CheckPermission( _
                    "UpdateGeographicalSettings") Then

                ' Only reached when the comparison is case-sensitive unequal, so "Kent" to "KENT"
                ' counts as a change, and the permission check allows it.
                _name = Value

                ' Marks the object so that Save will call CountyEngine instead of taking the
                ' no-change path.
                IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not cached; each read asks CountyEngine again, so Delete sees the current assignment state
    ''' at the moment it runs.
    ''' </summary>
    Public ReadOnly Property IsAssigned() As Boolean
        Get
            Return CountyEngine.IsAssigned(Me)
        End Get
    End Property

#End Region

#Region "Methods (Public)"

    ''' <summary>
    ''' If the base Save returns anything other than Success, that result is returned unchanged and
    ''' neither the permission check nor the engine runs.
    ''' </summary>
    Public Overrides Function Save() As Result

        Dim CountyResult As Result = Nothing
        Dim CountyEngineResult As Result = Nothing

        Log.Debug(Constants.CoreDLL, ClassName, "Save", _
                    String.Format("Attempting to save the County {0}.", Key))

        ' call the base object Save function
        CountyResult = MyBase.Save()

        If CountyResult.Status = ResponseStatus.Success Then
            If PermissionEngine.GetInstance().CheckPermission( _
                    Security.Permissions.UPDATE_GEOGRAPHICAL_SETTINGS) Then
                ' A new or changed county has its LastModifiedDateUTC stamped before the engine
                ' call. The timestamp is set even if the engine then fails.
                If IsDirty OrElse IsNew Then
                    'We will need to create a new county or modify an existing one
                    Try
                        'Set the LastModifiedDate
                        MyBase.LastModifiedDateUTC = DateTime.UtcNow

                        'Attempt to save the County
                        CountyEngineResult = CountyEngine.Save(Me)

                        'Verify that the County saved successfully
                        If CountyEngineResult.Status = ResponseStatus.Success Then
                            Log.Debug(Constants.CoreDLL, ClassName, "Save", _
                                String.Format("Successfully saved County {0}.", Key))
                            ' The county name is passed as a "countyname=" substitution value
                            ' along with the result code and component id.
                            CountyResult.SetResponse(ResponseStatus.Success, _
                                ResultCodes.GeographicalSuccessUpdate, ComponentIDs.Geographical, "GeographicalSuccess", _
                                String.Format("countyname={0}", _name))
                        Else
                            Log.Debug(Constants.CoreDLL, ClassName, "Save", _
                                String.Format("Failed to save County {0}.", _name))
                            CountyResult.SetResponse(ResponseStatus.Error, _
                                ResultCodes.GeographicalFailureUpdate, ComponentIDs.Geographical, "GeographicalError", _
                                String.Format("countyname={0}", _name))
                            ' Nests the engine's own result under the generic failure so the
                            ' caller can see the underlying cause.
                            CountyResult.AppendChild(CountyEngineResult)
                        End If

                    Catch ex As Exception
                        ' An exception from the engine is turned into an error Result and not
                        ' rethrown, so callers must check Status, not catch exceptions.
                        Log.Error(Constants.CoreDLL, ClassName, "Save", _
                            String.Format("The exception {0} occurred while attempting to save the County.", ex.Message))
                        CountyResult.SetResponse(ResponseStatus.Error, _
                            ResultCodes.GenericError, ComponentIDs.Geographical, "GeographicalError")
                        CountyResult.AdvancedErrors = String.Format( _
                            "The following exception occurred while attempting to save the County: {0}.", _
                            ex.StackTrace)

                    End Try

                Else
                    ' When neither IsDirty nor IsNew is set, no database call is made but Success
                    ' is still returned.
                    Log.Debug(Constants.CoreDLL, ClassName, "Save", _
                        String.Format("No data has changed for County {0}. A save is not required.", Key))
                    'Return a result anyway otherwise a client might think the save failed. No changes will be needed in any other area of the system
                    CountyResult.SetResponse(ResponseStatus.Success, _
                        ResultCodes.GeographicalSuccessUpdate, ComponentIDs.Geographical, "GeographicalSuccess", _
                        String.Format("countyname={0}", _name))
                End If

            Else
                ' A permission failure is logged with the current account id and reported as a
                ' SecurityWarning error rather than an exception.
                Log.Debug(Constants.CoreDLL, ClassName, "Save", _
                    String.Format("The Account Id: {0} has insufficient permissions to save a County.", _
                    SystemSetting.CurrentLogin.AccountId))
                CountyResult.SetResponse(ResponseStatus.Error, _
                    ResultCodes.SecurityWarning, ComponentIDs.Geographical, "SecurityError")

            End If

        End If

        Return CountyResult

    End Function

    ''' <summary>
    ''' The order is base Delete, then permission, then the assignment check, then the engine. A
    ''' county that is still assigned is never passed to CountyEngine.Delete.
    ''' </summary>
    Public Overrides Function Delete() As Result

        Dim CountyResult As Result = Nothing
        Dim CountyEngineResult As Result = Nothing

        Log.Debug(Constants.CoreDLL, ClassName, "Delete", _
                    String.Format("Attempting to delete the County {0}.", Key))

        CountyResult = MyBase.Delete()

        If CountyResult.Status = ResponseStatus.Success Then
            If PermissionEngine.GetInstance().CheckPermission( _
                        Security.Permissions.UPDATE_GEOGRAPHICAL_SETTINGS) Then
                Try
                    'Check if the County is still assigned
                    If IsAssigned Then
                        ' Deletion is refused while IsAssigned is true; the result carries
                        ' GeographicalFailureAssign so callers can tell this apart from an engine
                        ' failure.
                        Log.Debug(Constants.CoreDLL, ClassName, "Delete", _
                            String.Format("Unable to delete the County {0} as it is assigned to existing Accounts.", Key))
                        CountyResult.SetResponse(ResponseStatus.Error, _
                            ResultCodes.GeographicalFailureAssign, ComponentIDs.Geographical, "GeographicalError", _
                            String.Format("countyname={0}", _name))
                    Else
                        'Attempt to delete the County
                        CountyEngineResult = CountyEngine.Delete(Me)

                        'Verify that the County was deleted successfully
                        If CountyEngineResult.Status = ResponseStatus.Success Then
                            Log.Debug(Constants.CoreDLL, ClassName, "Delete", _
                                String.Format("Successfully deleted County {0}.", Key))
                            CountyResult.SetResponse(ResponseStatus.Success, _
                                ResultCodes.GeographicalSuccessRemove, ComponentIDs.Geographical, "GeographicalSuccess", _
                                String.Format("countyname={0}", _name))
                            ' IsDeleted is set only after the engine reports success; every
                            ' failure path leaves it unchanged.
                            IsDeleted = True
                        Else
                            Log.Debug(Constants.CoreDLL, ClassName, "Delete", _
                                String.Format("Failed to delete County {0}.", _name))
                            CountyResult.SetResponse(ResponseStatus.Error, _
                                ResultCodes.GeographicalFailureRemove, ComponentIDs.Geographical, "GeographicalError", _
                                String.Format("countyname={0}", _name))
                            ' As in Save, the engine's result is attached as a child so the
                            ' detailed failure travels back with the generic one.
                            CountyResult.AppendChild(CountyEngineResult)
                        End If
                    End If

                Catch ex As Exception
                    Log.Error(Constants.CoreDLL, ClassName, "Delete", _
                        String.Format("The exception {0} occurred while attempting to delete the County.", ex.Message))
                    ' Exceptions, including any thrown while evaluating IsAssigned, end here as a
                    ' GenericError result.
                    CountyResult.SetResponse(ResponseStatus.Error, _
                        ResultCodes.GenericError, ComponentIDs.Geographical, "GeographicalError")
                    CountyResult.AdvancedErrors = String.Format( _
                        "The following exception occurred while attempting to delete the County: {0}.", _
                        ex.StackTrace)

                End Try

            Else
                Log.Debug(Constants.CoreDLL, ClassName, "Delete", _
                    String.Format("The Account Id: {0} has insufficient permissions to delete a County.", _
                    SystemSetting.CurrentLogin.AccountId))
                CountyResult.SetResponse(ResponseStatus.Error, _
                    ResultCodes.SecurityWarning, ComponentIDs.Geographical, "SecurityError")

            End If

        End If

        Return CountyResult

    End Function

    ''' <summary>
    ''' For example, county code "KNT" with country code "GB" gives "KNT|GB".
    ''' CountyCollection.Contains builds the same string, so changing this format would break
    ''' collection lookups.
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            Return _countyCode & "|" & _countryCode
        End Get
    End Property

#End Region

End Class
