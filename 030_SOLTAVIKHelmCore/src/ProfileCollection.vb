Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

''' -----------------------------------------------------------------------------
''' Class	: ProfileCollection
''' -----------------------------------------------------------------------------
''' <summary>
''' This class contains a list of Profiles.
''' </summary>
''' -----------------------------------------------------------------------------
Public NotInheritable Class ProfileCollection
    Inherits HelmObjectList(Of Profile)

    Private Const ClassName As String = "ProfileCollection"

    ''' <summary>
    ''' The Constructor.
    ''' </summary>
    Friend Sub New()
        MyBase.New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

    ''' <summary>
    ''' The item at a given index.
    ''' </summary>
    ''' <value>The index.</value>
    Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As Profile
        Get
            ' Delegates to the base list. Index is a position in the list, not a
            ' ProfileItemId.
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Accesses a record by its key.
    ''' </summary>
    ''' <value>The key.</value>
    ''' <param name="ProfileItemId">The key of the record to return.</param>
    ''' <remarks>
    ''' This method will first look for the record in the collection, if not found it will try to get it from the database.
    ''' </remarks>
    Public ReadOnly Property Entry(ByVal ProfileItemId As Integer, ByVal AccountId As Integer) As Profile
        Get
            ' Entry stays Nothing when the profile is neither cached nor found in the store.
            ' It is also Nothing when an exception occurs, because exceptions are logged here
            ' and not rethrown.
            Entry = Nothing
            Dim ReturnResult As Result = Nothing
            Try
                ' When the profile is already in the collection, Contains fills Entry through
                ' its ByRef argument, and no database read happens.
                If Not Contains(ProfileItemId, AccountId, Entry) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Profile Item Id {0} is not in the collection. Attempting to retrieve the Profile from the database.", ProfileItemId))
                    ReturnResult = ProfileEngine.GetInstance.GetAccountProfileEntry(ProfileItemId, AccountId, Entry)
                    If ReturnResult.Status = ResponseStatus.Success AndAlso Not Entry Is Nothing Then
                        ' Only a successful retrieval that returned a profile is cached, so a
                        ' missing profile is looked up in the database again on every read.
                        Add(Entry)
                    End If
                End If
            Catch Ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Profile Item Id {1} from the collection.", Ex.Message, ProfileItemId))
            End Try
        End Get
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This method returns the item with the given key from the data store.
    ''' <paramref name="ProfileItemId">The key to look for.</paramref>
    ''' <paramref name="AccountId">The Account Id to look for.</paramref>
    ''' <paramref name="ProfileRef">A reference to a Profile.</paramref>
    ''' </summary>
    ''' <returns>True if the item was found.</returns>
    ''' -----------------------------------------------------------------------------
    Public Overloads Function Contains(ByVal ProfileItemId As Integer, ByVal AccountId As Integer, ByRef ProfileRef As Profile) As Boolean
        ' This key must match Profile.Key, for example 7|42 for profile item 7 of account 42.
        Return MyBase.Contains(ProfileItemId & "|" & AccountId, ProfileRef)
    End Function

End Class
