' Keeps a keyed list of ProfileItem objects that works as a read-through cache. A lookup by id
' first checks the list using the item's Key string. On a miss, it loads the item through
' ProfileItemEngine and adds it to the list.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

Public NotInheritable Class ProfileItemCollection
	Inherits HelmObjectList(Of ProfileItem)

#Region " Internal Properties "

	Private Const ClassName As String = "ProfileItemCollection"

#End Region

#Region " Constructors "

	Public Sub New()
		MyBase.New()
		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
	End Sub

#End Region

#Region " Public Properties "

	Public ReadOnly Default Property Item(ByVal Index As Integer) As ProfileItem
		Get
			Return MyBase.Item(Index)
		End Get
	End Property

	Public ReadOnly Property Entry(ByVal ProfileItemId As Integer) As ProfileItem
		Get
			Dim objReturn As ProfileItem = Nothing
			Dim objResponse As Result = Nothing

			Try
				' For example, Entry(42) with no item keyed "42" loads the item from the engine
				' and adds it, so a second Entry(42) is served from the list. If the load does not
				' succeed or yields Nothing, nothing is added and whatever the engine placed in
				' the reference is returned. Exceptions are logged and not rethrown.
				If Not (Contains(ProfileItemId, objReturn)) Then
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Profile Item Id {0} is not in the collection. Attempting to retrieve the Profile Item from the database.", ProfileItemId))
					objResponse = ProfileItemEngine.GetInstance().GetAccountProfileItem(ProfileItemId, objReturn)

					If (objResponse.Status = Response.ResponseStatus.Success) AndAlso (objReturn IsNot Nothing) Then
						Me.Add(objReturn)
					End If
				End If
			Catch xcp As Exception
				Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Profile Item Id {1} from the collection.", xcp.Message, ProfileItemId))
			End Try

			Return objReturn
		End Get
	End Property

#End Region

#Region " Public Methods "

	''' <summary>
	''' Converts the id to the same string form that ProfileItem.Key uses, so the lookup matches
	''' items keyed by their id.
	''' </summary>
	Public Overloads Function Contains(ByVal ProfileItemId As Integer, ByRef ProfileItemRef As ProfileItem) As Boolean
		Return MyBase.Contains(ProfileItemId.ToString(), ProfileItemRef)
	End Function

#End Region

End Class
