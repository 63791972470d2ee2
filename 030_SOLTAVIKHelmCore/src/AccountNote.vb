Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Framework
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Helm.Response


''' -----------------------------------------------------------------------------
''' Project	 : Helm.Core
''' Class	 : AccountNote
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Defines the Account Note object.
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Public NotInheritable Class AccountNote
    Inherits HelmDataObject

    'Constants
    Private Const ClassName As String = "AccountNote"

    'Class Variables
    Private _noteId As Integer
    Private _AccountId As Integer
    Private _noteBody As String
    ''' <summary>
    ''' Both dates are stored as Long tick counts and are treated as UTC. ReminderDateLocal and
    ''' ExpiryDateLocal rebuild them with DateTimeKind.Utc before converting to local time.
    ''' </summary>
    Private _reminderDateUTC As Long
    Private _ExpiryDateUTC As Long
    Private _pageId As String
    Private _urlParameters As String


#Region " Constructor "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Initializes a new instance of the AccountNote class.
    ''' </summary>
    ''' <param name="noteId">The note id.</param>
    ''' <param name="accountId">The Account Id that represents the Account Note.</param>
    ''' <param name="noteBody">The note body.</param>
    ''' <param name="reminderDate">The reminder date.</param>
    ''' <param name="ExpiryDate">The expiry date.</param>
    ''' <param name="pageId">The page ID (can be null, uses the TemplateId).</param>
    ''' <param name="urlParameters">Any additional parameters to pass to the page listed in Page ID.</param>
    ''' <param name="createDate">The creation date.</param>
    ''' <param name="lastModifiedDate">The last modified date.</param>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Friend Sub New(ByVal NoteId As Integer, ByVal AccountId As Integer, ByVal NoteBody As String, _
        ByVal ReminderDate As Long, ByVal ExpiryDate As Long, ByVal PageId As String, _
        ByVal UrlParameters As String, ByVal CreationDate As Date, ByVal LastModifiedDate As Date)
        ' The creation and modification dates go to the base object. IsNew comes from the note
        ' id alone, so any caller building an unsaved note must pass -1.
        MyBase.New(CreationDate, LastModifiedDate)

        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        _noteId = NoteId
        _AccountId = AccountId
        _noteBody = NoteBody
        ' This assigns the result of the comparison, so a note is new only when its id is
        ' exactly -1. Any other value, including 0, counts as already stored.
        Me.IsNew = _noteId = -1

        _reminderDateUTC = ReminderDate
        _ExpiryDateUTC = ExpiryDate
        _pageId = PageId
        _urlParameters = UrlParameters
    End Sub

#End Region

#Region " Public Properties - Read Only "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' The Note Id.
    ''' </summary>
    ''' <value>A Int32 type value.</value>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public ReadOnly Property NoteId() As Integer
        Get
            Return _noteId
        End Get
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' The Account Id that represents the Account Note.
    ''' </summary>
    ''' <value>A Int32 type value.</value>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public ReadOnly Property AccountId() As Integer
        Get
            Return _AccountId
        End Get
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' The body of the Account Note.
    ''' </summary>
    ''' <value>A String type value.</value>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Property Message() As String
        Get
            Return _noteBody
        End Get
        Set(ByVal value As String)
            ' Every setter silently does nothing when the value is unchanged or when
            ' UpdateAccount is denied. No error is raised, and IsDirty stays as it was, so a
            ' later Save may report that nothing changed.
            If String.Compare(value, _noteBody) <> 0 _
                AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
                _noteBody = value
                IsDirty = True
            End If
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' The date and time the reminder email will be sent.
    ''' </summary>
    ''' <value>A Int64 type value.</value>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public WriteOnly Property ReminderDate() As Long
        Set(ByVal value As Long)
            ' This only compares ticks, with no range check. A value outside the Date tick
            ' range is accepted here and only fails later in ReminderDateLocal.
            If value <> _reminderDateUTC AndAlso _
                PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
                _reminderDateUTC = value
                IsDirty = True
            End If
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' The date and time the reminder email will be sent.
    ''' </summary>
    ''' <value>A Int64 type value.</value>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public ReadOnly Property ReminderDateUTC() As Long
        Get
            Return _reminderDateUTC
        End Get
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' The expiry date and time for the Account Note.
    ''' </summary>
    ''' <value>A Int64 type value.</value>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Property ExpiryDate() As Long
        Get
            Return _ExpiryDateUTC
        End Get
        Set(ByVal value As Long)
            If value <> _ExpiryDateUTC AndAlso _
                PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
                _ExpiryDateUTC = value
                IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' This returns Nothing when the stored ticks equal DatabaseConstants.DateFieldNull.
    ''' Otherwise the Date is built from raw ticks with an unspecified Kind, not Utc.
    ''' </summary>
    Public ReadOnly Property ExpiryDateUTC() As Nullable(Of Date)
        Get
            Dim _Result As New Nullable(Of Date)
            Dim _TempDate As Date

            If _ExpiryDateUTC <> DatabaseConstants.DateFieldNull Then
                ' New Date(ticks) throws ArgumentOutOfRangeException unless the ticks lie
                ' between 0 and Date.MaxValue.Ticks.
                _TempDate = New Date(_ExpiryDateUTC)
                _Result = _TempDate
            End If

            Return _Result
        End Get
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' The page ID (can be null, uses the TemplateId). 
    ''' </summary>
    ''' <value>A String type value.</value>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Property PageId() As String
        Get
            Return _pageId
        End Get
        Set(ByVal value As String)
            ' An empty value is replaced by the literal marker "!$%NULL%$!" before it is
            ' stored. Reading PageId back therefore returns that marker, never an empty
            ' string.
            If String.Compare(value, _pageId) <> 0 _
                AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
                If value = String.Empty Then value = "!$%NULL%$!"
                _pageId = value
                IsDirty = True
            End If
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets or sets the url parameters.
    ''' </summary>
    ''' <value>The url parameters.</value>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Property UrlParameters() As String
        Get
            Return _urlParameters
        End Get
        Set(ByVal value As String)
            If String.Compare(value, _urlParameters) <> 0 _
                AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
                ' This follows the same rule as PageId: an empty string is stored and returned
                ' as "!$%NULL%$!".
                If value = String.Empty Then value = "!$%NULL%$!"
                _urlParameters = value
                IsDirty = True
            End If
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the reminder date in the local time zone.
    ''' </summary>
    ''' <returns>A Date type value.</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public ReadOnly Property ReminderDateLocal() As Date
        Get
            ' The Date constructor throws if the stored ticks are out of range, so
            ' ReminderDate must hold valid ticks before this is read.
            Dim _TempDate As New Date(_reminderDateUTC, DateTimeKind.Utc)
            Return _TempDate.ToLocalTime()
        End Get
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the expiry date in the local time zone.
    ''' </summary>
    ''' <returns>A Date type value.</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public ReadOnly Property ExpiryDateLocal() As Date
        Get
            ' Unlike ExpiryDateUTC, this does not test for DateFieldNull. The stored ticks
            ' must form a valid Date, or the constructor throws.
            Dim _TempDate As New Date(_ExpiryDateUTC, DateTimeKind.Utc)
            Return _TempDate.ToLocalTime()
        End Get
    End Property

#End Region

#Region " Public Methods "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets a key that can be used to identify an object within a collection.
    ''' </summary>
    ''' <value>A string representing the key that identifies this object.</value>
    ''' <remarks>
    ''' The key is the Note Id.
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides ReadOnly Property Key() As String
        Get
            ' The key is the note id as text, and AccountNoteCollection.Contains looks notes
            ' up with the same form. An unsaved note has the key "-1" until Save replaces
            ' _noteId.
            Return _noteId.ToString()
        End Get
    End Property

#End Region

#Region " CRUD Functions "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Saves the Account Note object to the database.
    ''' </summary>
    ''' <returns>A Result type value.</returns>
    ''' <remarks>
    ''' The save fails if an expiry date is set and the reminder date is not before it.
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Save() As Result
        Dim _Result As Result = Nothing
        Dim _Result2 As Result = Nothing

        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                String.Format("Attempting to save the Account Note {0}.", _AccountId))
        ' If the base save does not succeed, its result is returned unchanged and none of the
        ' checks below run.
        _Result = MyBase.Save()

        If _Result.Status = ResponseStatus.Success Then
            ' Permission is checked again at save time, so a note whose setters ran under a
            ' different login is still refused here.
            If PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
                ' A note that is neither dirty nor new skips the database and still reports
                ' success code 18, the same response as a real save.
                If IsDirty OrElse IsNew Then
                    Try
                        ' Unless the expiry holds -777745684, the reminder must be strictly
                        ' earlier than the expiry. For example, reminder 500 and expiry 500
                        ' fail with code 54, while 499 and 500 pass. Nothing is written when
                        ' this check fails.
                        If _ExpiryDateUTC <> Structures.VoidValue.VoidInteger64 AndAlso _
                            _reminderDateUTC >= _ExpiryDateUTC Then
                            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                    ClassName, "Save", String.Format("Unable to save the Account Note Id {0} as the Reminder and Expiry Dates are invalid.", _noteId))
                            _Result.SetResponse(ResponseStatus.Failure, 54, _
                                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                        Else
                            ' The timestamp is set before the engine call so that it is saved
                            ' with the note. If the engine then fails, the new value stays on
                            ' the object.
                            LastModifiedDateUTC = Date.UtcNow()

                            ' Save the object through the appropriate Engine
                            _Result2 = AccountNoteEngine.GetInstance().Save(Me)

                            If _Result2.Status = ResponseStatus.Success Then
                                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                        ClassName, "Save", String.Format("Successfully saved Account Note Id {0} for Account {1}.", NoteId, AccountId))
                                _Result.SetResponse(ResponseStatus.Success, 18, _
                                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
                                ' On success the engine result carries the note id. For a new
                                ' note this replaces -1, which also changes Key.
                                _noteId = _Result2.GetInteger
                            Else
                                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                        ClassName, "Save", String.Format("Failed to save Account Note Id {0} for Account {1}.", NoteId, AccountId))
                                _Result.SetResponse(ResponseStatus.Failure, 39, _
                                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                                ' The engine's own result is attached as a child so its
                                ' failure detail reaches the caller under code 39.
                                _Result.AppendChild(_Result2)
                            End If
                        End If
                    Catch _ex As Exception
                        Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, _
                                "Save", String.Format("The exception {0} occurred while attempting to save the Account Note.", _
                                _ex.Message))
                        _Result.SetResponse(ResponseStatus.Failure, 1, _
                                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        ' AdvancedErrors receives the stack trace, while the log entry above
                        ' records only the message.
                        _Result.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Account Note: {0}.", _ex.StackTrace)
                    End Try
                Else 'No data has changed.
                    Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
                            "Save", String.Format("No data has changed for Account Note Id {0}. A save is not required.", _
                            NoteId))
                    _Result.SetResponse(ResponseStatus.Success, 18, _
                            "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
                End If
            Else
                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                        String.Format("The Account Id: {0} has insufficient permissions to save an Account Note.", _
                        SystemSetting.CurrentLogin.AccountId))
                _Result.SetResponse(ResponseStatus.Failure, 1, _
                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return _Result
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Deletes the Account Note object from the database.
    ''' </summary>
    ''' <returns>A Result type value.</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function [Delete]() As Result
        Dim _Result As Result = Nothing
        Dim _Result2 As Result = Nothing

        Diagnostics.Log.Write("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                String.Format("Attempting to delete the Account Note (Id {0}, Account Id: {1}).", NoteId, AccountId))
        _Result = MyBase.Delete()

        If _Result.Status = ResponseStatus.Success Then
            If PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
                Try
                    ' Unlike Save, there is no IsNew or IsDirty check here, so the engine is
                    ' called even for a note whose id is still -1.
                    _Result2 = AccountNoteEngine.GetInstance().Delete(Me)
                    If _Result2.Status = ResponseStatus.Success Then
                        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                String.Format("Successfully deleted Account Note (Note Id {0}, Account Id: {1}).", NoteId, AccountId))
                        _Result.SetResponse(ResponseStatus.Success, 19, _
                                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
                        ' IsDeleted is set only after the engine reports success. Any failure
                        ' or exception leaves it unchanged.
                        IsDeleted = True
                    Else
                        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                String.Format("Failed to delete Account Note (Note Id {0}, Account Id: {1}).", NoteId, AccountId))
                        _Result.SetResponse(ResponseStatus.Failure, 40, _
                                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                    End If
                Catch _ex As Exception
                    Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                            String.Format("The exception {0} occurred while attempting to delete the Account Note.", _ex.Message))
                    _Result.SetResponse(ResponseStatus.Failure, 1, _
                            "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    _Result.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Account Note: {0}.", _ex.StackTrace)
                End Try
            Else
                Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                        String.Format("The Account Id: {0} has insufficient permissions to delete an Account Note.", _
                        SystemSetting.CurrentLogin.AccountId))
                _Result.SetResponse(ResponseStatus.Failure, 1, _
                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return _Result
    End Function

#End Region

End Class
