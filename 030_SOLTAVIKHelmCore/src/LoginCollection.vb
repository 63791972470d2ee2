' Keeps a list of Login objects keyed by login id, loading missing ones on demand. Entry first
' looks up the id in the list, then asks LoginEngine for it and caches a successful result, so
' repeated lookups skip the database. Administrators and AutoSignupLogin read the same cached
' list, so they see only logins already loaded.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response

Public NotInheritable Class LoginCollection

	Inherits HelmObjectList(Of Login)
	Private Const ClassName As String = "LoginCollection"
	Public Sub New()
		MyBase.New()
		Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
	End Sub

	Public ReadOnly Property Entry(ByVal LoginId As Integer) As Login
		Get

			' Try and get the Login object.  Will return False if the 
			'  login is not in the collection, so we need to deal with it

			Dim _loginObj As Login = Nothing

			Dim objResponse As Response.Result = Nothing

			Try

				' When found, Contains fills _loginObj through its ByRef argument.
				If Not Contains(LoginId, _loginObj) Then

					Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Login Id {0} is not in the collection. Attempting to retrieve the Login from the database.", LoginId))
					objResponse = LoginEngine.GetInstance().GetLogin(LoginId, _loginObj)

					' Only a Success status with a non-null login is cached. On any other status,
					' whatever GetLogin left in _loginObj is returned without being added.
					If objResponse.Status = ResponseStatus.Success AndAlso Not _loginObj Is Nothing Then

						Me.Add(_loginObj)

					End If

				End If

			Catch ex As Exception

				' The exception is logged and not rethrown, so the caller gets _loginObj as it
				' stood, possibly Nothing.
				Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Login Id {1} from the collection.", ex.Message, LoginId))

			End Try

			Return _loginObj

		End Get
	End Property
	Default Public ReadOnly Property Item(ByVal Index As Integer) As Login
		Get
			Return MyBase.Item(Index)
		End Get
	End Property

	Public ReadOnly Property Administrators() As LoginCollection
		Get
			' Make a copy of the collection passed into the method to avoid orginal collection being destroied 
			Dim filter As HelmCollectionFilter = New HelmCollectionFilter
			Dim loginCol As LoginCollection = New LoginCollection
			filter.Criteria.Add(New HelmCollectionFilterCriteria("IsAdministrator", FilterOperators.Equal, True))
			' Filter writes only logins whose IsAdministrator equals True into loginCol.
			Me.Filter(filter, loginCol)
			Return loginCol
		End Get
	End Property

	Friend ReadOnly Property AutoSignupLogin() As Login
		Get
			Dim _autoLogin As Login = Nothing
			Dim autoSignupProperty As LoginProperty = Nothing

			' The first login whose IsAutoSignup value is "True" wins. If no login matches, the
			' result is Nothing.
			For Each objLogin As Login In Me
				autoSignupProperty = objLogin.GetProperty("IsAutoSignup")
				If Not autoSignupProperty Is Nothing AndAlso autoSignupProperty.Value = Boolean.TrueString Then
					_autoLogin = objLogin
					Exit For
				End If
			Next

			Return _autoLogin
		End Get
	End Property

	Friend Overloads Function Contains(ByVal LoginId As Integer, ByRef LoginRef As Login) As Boolean
		' The integer id becomes the string key for the lookup, for example 42 becomes "42".
		Return Contains(LoginId.ToString, LoginRef)
	End Function

End Class
