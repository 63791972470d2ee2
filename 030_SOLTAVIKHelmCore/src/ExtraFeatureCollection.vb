Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

''' <summary>Manages the collection of extra feature objects.</summary>
Public NotInheritable Class ExtraFeatureCollection
	Inherits HelmObjectList(Of ExtraFeature)

#Region "Constants"

	Private Const ClassName As String = "ExtraFeatureCollection"

#End Region

#Region "Constructor/Finalizer"

	''' <summary>Initializes a new instance of the <c>ExtraFeatureCollection</c> class.</summary>
	Public Sub New()
		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
	End Sub

#End Region

#Region "Public Properties"

	''' <summary>Gets the <c>ExtraFeature</c> object stored at the specified index.</summary>
	''' <param name="Index">The index of the <c>ExtraFeature</c> you want to retrieve.</param>
	''' <returns>The <c>ExtraFeature</c> at the specified <paramref name="Index"/>.</returns>
	Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As ExtraFeature
		Get
			Return MyBase.Item(Index)
		End Get
	End Property

	''' <summary>Gets the <c>ExtraFeature</c> with the specified id. If an <c>ExtraFeature</c> with that id does not exist in the application collection, then it is retrieved from the database.</summary>
	''' <param name="ExtraFeatureId">The ExtraFeatureId of the <c>ExtraFeature</c> to be located.</param>
	''' <returns>The <c>ExtraFeature</c> with the specified id, if it can be located. Otherwise, <see langword="null"/>.</returns>
	Public Overloads ReadOnly Property Entry(ByVal ExtraFeatureId As Integer) As ExtraFeature
		Get
			Dim FeatureEntry As ExtraFeature = Nothing
			Dim Result As Result = Nothing
			Try
				' Contains fills FeatureEntry through its ByRef argument when the id is
				' already cached, so the database is read only on a miss.
				If Not Me.Contains(ExtraFeatureId, FeatureEntry) Then
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("ExtraFeature Id {0} is not in the collection. Attempting to retrieve the ExtraFeature from the database.", ExtraFeatureId))
					Result = ExtraFeatureEngine.GetExtraFeature(ExtraFeatureId, FeatureEntry)
					' A failed or empty lookup leaves the collection unchanged, so a later
					' request for the same id queries the database again.
					If Result.Status = ResponseStatus.Ok AndAlso Not FeatureEntry Is Nothing Then
						Me.Add(FeatureEntry)
					End If
				End If
			Catch ex As Exception
				' Errors are logged, not raised; the caller receives Nothing or whatever
				' FeatureEntry held when the failure occurred.
				Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Extra Feature Id {1} from the collection.", ex.Message, ExtraFeatureId))
			End Try

			Return FeatureEntry
		End Get
	End Property

#End Region

#Region "Public Methods"

	''' <summary>Check if there is an ExtraFeature object with a certain Id.</summary>
	''' <param name="ExtraFeatureId">The ExtraFeatureId of the <c>ExtraFeature</c> to be located.</param>
	''' <param name="ExtraFeatureRef">Receives the <c>ExtraFeature</c> found, if any.</param>
	''' <returns>True if there is an ExtraFeature object with that id, False otherwise.</returns>
	Public Overloads Function Contains(ByVal ExtraFeatureId As Integer, ByRef ExtraFeatureRef As ExtraFeature) As Boolean
		' The base list is keyed by strings, so id 42 is looked up as "42".
		Return MyBase.Contains(ExtraFeatureId.ToString(), ExtraFeatureRef)
	End Function

#End Region

End Class
