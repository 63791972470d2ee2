Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

''' <summary>
''' A cache of provision parameters keyed by "ProvisionId|ParameterId", which loads missing
''' entries from the database.
''' </summary>
Public NotInheritable Class PlanTemplateProvisionParameterCollection
	Inherits SOLTAVIK.Base.HelmObjectList(Of PlanTemplateProvisionParameter)

	' Private class constants.
	Private Const ClassName As String = "AccountCollection"

	''' <summary>
	''' Constructor.
	''' </summary>
	Friend Sub New()
		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
	End Sub

	''' <summary>
	''' Gets a PlanTemplateProvisionParameter by its index.
	''' </summary>
	Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) As PlanTemplateProvisionParameter
		Get
			Return MyBase.Item(Index)
		End Get
	End Property

	''' <summary>
	''' Gets a Plan Template Provision Parameter object by its provision id and parameter id. 
	''' First checks whether the collection contains the requested object. If the information
	''' is not in the collection, searches the database for the requested information.
	''' </summary>
	Public Overloads ReadOnly Property Entry _
	(
		ByVal ProvisionId As Integer,
		ByVal ParameterId As Integer
	) As PlanTemplateProvisionParameter
		Get
			Dim PlanTemplateProvisionParameterRef As PlanTemplateProvisionParameter = Nothing
			Dim result As Result = Nothing

			Try
				' If the parameter is not in the collection, get it.
				If Contains(ProvisionId, ParameterId, PlanTemplateProvisionParameterRef) = False Then
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Plan Template Provision Parameter (ProvisionId: {0}, ParameterId: {1}) is not in the collection. Attempting to retrieve the Plan Template Provision Parameter from the database.", ProvisionId, ParameterId))
					result = PlanTemplateProvisionParameterEngine.GetParameter(ProvisionId, ParameterId, PlanTemplateProvisionParameterRef)

					' Only a successful lookup that returned an object is cached. Anything
					' else is not stored, so the next call queries the database again.
					If result.Status = ResponseStatus.Success And PlanTemplateProvisionParameterRef IsNot Nothing Then
						Add(PlanTemplateProvisionParameterRef)
					End If
				End If
			Catch ex As Exception
				' Errors are logged, not rethrown. The caller gets Nothing, or a reference
				' that was not added to the collection.
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Plan Template Provision Parameter from the collection.", ex.Message))
			End Try

			Return PlanTemplateProvisionParameterRef
		End Get
	End Property

	''' <summary>
	''' Looks for a Plan Template Provision Parameter matching the supplied values.
	''' </summary>
	Public Overloads Function Contains _
	(
		ByVal ProvisionId As Integer,
		ByVal ParameterId As Integer,
		ByRef PlanTemplateProvisionParameterRef As PlanTemplateProvisionParameter
	) As Boolean
		' This must match PlanTemplateProvisionParameter.Key, for example "12|3".
		Dim planTemplateProvisionParameterKey As String = String.Concat(ProvisionId, "|", ParameterId)
		Return MyBase.Contains(planTemplateProvisionParameterKey, PlanTemplateProvisionParameterRef)
	End Function

End Class
