Imports SOLTAVIK.Helm.Response

''' -----------------------------------------------------------------------------
''' Project	 : Helm.Core
''' Class	 : AccountNoteCollection
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Defines the Account Note collection object.
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Public NotInheritable Class AccountNoteCollection
    Inherits Base.HelmObjectList(Of AccountNote)

    'Constants
    Private Const ClassName As String = "AccountNoteCollection"

#Region " Constructor "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Initializes a new instance of the AccountNoteCollection class.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Friend Sub New()
        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", _
                "Creating a new object instance.")
    End Sub

#End Region

#Region " Public Properties - Read Only "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the requested AccountNote object based on the index (int).
    ''' </summary>
    ''' <value></value>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overloads ReadOnly Property Item(ByVal Index As Integer) As AccountNote
        Get
            ' This reads by position, not by note id. Lookups by id go through Entry or
            ' Contains.
            Return MyBase.Item(Index)
        End Get
    End Property

#End Region

#Region " Public Methods "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Retrieves the requested AccountNote object based on the given AccountNoteId (key).
    ''' </summary>
    ''' <value></value>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Friend Overloads ReadOnly Property Entry(ByVal AccountNoteId As Integer) As AccountNote
        Get
            ' Define a variable to store the return value from the collection.
            Dim _AccountNoteRef As AccountNote = Nothing

            ' This returns Nothing when the note is neither cached nor found, and also when an
            ' exception occurs. Exceptions are logged and not rethrown, so callers must check
            ' for Nothing.
            Try
                ' If the Account Note is not in the collection then
                If Not Contains(AccountNoteId, _AccountNoteRef) Then
                    ' Log a debug statement indicating that the Account Note is not in the collection.
                    Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
                            "Entry", String.Format("Account Note Id {0} is not in the collection. Attempting to retrieve the Account Note from the database.", _
                            AccountNoteId))

                    ' Retrieve the Account Note from the database.
                    Dim _Result As Result = AccountNoteEngine.GetInstance(). _
                            GetAccountNote(AccountNoteId, _AccountNoteRef)

                    ' If the Account note was found in the database then
                    If _Result.Status = ResponseStatus.Success AndAlso Not (_AccountNoteRef Is Nothing) Then
                        ' Add the Account Note to the collection.
                        Add(_AccountNoteRef)
                    End If
                End If

            Catch _ex As Exception
                Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, _
                        "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Account Note Id {1} from the collection.", _
                        _ex.Message, AccountNoteId))
            End Try

            ' Return the appropriate Account Note.
            Return _AccountNoteRef
        End Get
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Checks the collection to see if it contains the given Account Note.
    ''' </summary>
    ''' <param name="AccountNoteId">The Account Note to check.</param>
    ''' <param name="AccountNoteRef">The reference to return the object in.</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Friend Function Contains(ByVal AccountNoteId As Integer, ByRef AccountNoteRef As AccountNote) As Boolean
        ' This looks the note up by its id converted to text, which matches AccountNote.Key.
        ' On a hit, AccountNoteRef is filled through the ByRef parameter, so Entry can return
        ' it without a second lookup.
        Return MyBase.Contains(AccountNoteId.ToString(), AccountNoteRef)
    End Function

#End Region

End Class
