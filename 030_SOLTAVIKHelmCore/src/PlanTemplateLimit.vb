Imports SOLTAVIK
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Base

''' <summary>
'''   Represents a Plan Template Limit.
''' </summary>
''' <remarks>
'''   This class cannot be inherited.
''' </remarks>
Public NotInheritable Class PlanTemplateLimit
	Inherits Limit

#Region "Members"

	''' <summary>
	'''   Identifies the name of the class.
	''' </summary>
	''' <remarks>
	'''   Used by the logging methods to identify the source of the log entry.
	''' </remarks>
	Private CLASS_NAME As String = "PlanTemplateLimit"

	''' <summary>
	'''   Stores the Plan Template number associated with the Limit.
	''' </summary>
	Private _planTemplateId As Integer

	''' <summary>
	'''   Stores a boolean value indicating if this Limit has been installed.
	''' </summary>
	Private _isInstalled As Boolean = False
	''' <summary>
	''' Filled by the engine from the row's PlanTemplateId column, which is read for the master
	''' template, so it can differ from _planTemplateId.
	''' </summary>
	Private _masterPlanTemplateId As Integer
	''' <summary>
	'''   Stores an instance of the parent Plan Template object.  
	''' </summary>
	Private _planTemplate As PlanTemplate = Nothing

#End Region

#Region "Constructors"

	''' <summary>
	'''   Initializes a new instance of the <see cref="PlanTemplateLimit" /> class.
	''' </summary>
	''' <param name="LimitName">
	'''   A <see cref="string" /> containing the codename for a Client Limit.
	''' </param>
	''' <param name="FriendlyName">
	'''   A <see cref="string" /> containing the friendly name for a Client Limit.
	''' </param>
	''' <param name="DataType">
	'''   A <see cref="enumerators.DataTypeEnum" /> indicating the limit type.
	''' </param>
	''' <param name="PlanTemplateId">
	'''   An <see cref="integer"/> containing the Id of the parent Plan Template.
	''' </param>
	''' <param name="MasterPlanTemplateId">
	'''   An <see cref="integer"/> containing the Id of parent Master Plan Template.
	''' </param>
	''' <param name="ProviderGuid">
	'''   A <see cref="guid" /> containing the globally unique identifier for the Provider.
	''' </param>
	''' <param name="ProviderTypeCode">
	'''   An <see cref="integer" /> containing the type code for the Provider.
	''' </param>
	''' <param name="OnlineServiceTypeCode">
	'''   An <see cref="integer" /> containing the type code for the Online Service.
	''' </param>
	''' <param name="IsInstalled">
	'''   A <see cref="boolean" /> value indicating the Limit is installed.
	''' </param>
	''' <param name="CreationDate">
	'''   A <see cref="date" /> containing the date the Limit was created.
	''' </param>
	''' <param name="LastModifiedDate">
	'''   A <see cref="date" /> containing the date the Limit was last modified.
	''' </param>
	''' <remarks>
	'''   This constructor is marked internal and can only be called from within the context of the current assembly.
	''' </remarks>
	Friend Sub New(ByVal LimitName As String, _
				   ByVal FriendlyName As String, _
				   ByVal DataType As DataTypeEnum, _
				   ByVal PlanTemplateId As Integer, _
				   ByVal MasterPlanTemplateId As Integer, _
				   ByVal ProviderGuid As Guid, _
				   ByVal ProviderTypeCode As Integer, _
				   ByVal OnlineServiceTypeCode As Integer, _
				   ByVal IsInstalled As Boolean, _
				   ByVal CreationDate As DateTime, _
				   ByVal LastModifiedDate As DateTime)
		MyBase.New(LimitName, FriendlyName, DataType, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, CreationDate, LastModifiedDate)
		Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", Me.CLASS_NAME, "Constructor", "Creating a new object instance.")

		Me._planTemplateId = PlanTemplateId
		_masterPlanTemplateId = MasterPlanTemplateId
		Me._isInstalled = IsInstalled
	End Sub

#End Region

#Region "Properties"

	''' <summary>
	'''   Gets the parent Plan Template Id.
	''' </summary>
	''' <value>
	'''   An <see cref="int32" /> containing the parent Plan Template Id.
	''' </value>
	Public ReadOnly Property PlanTemplateId() As Integer
		Get
			Return Me._planTemplateId
		End Get
	End Property

	Public ReadOnly Property MasterPlanTemplateId() As Integer
		Get
			Return Me._masterPlanTemplateId
		End Get
	End Property
	''' <summary>
	''' Code 0 returns ProviderType.Name without loading any template. For other codes, the
	''' master template's resources are searched. Codes above 2000 are matched against the
	''' extensions of each service, and lower codes against the resource itself. A match needs
	''' the same provider guid, compared case-insensitively as text, and equal provider and
	''' online service type codes. With no match the result is an empty string.
	''' </summary>
	Public ReadOnly Property ProviderFriendlyName() As String
		Get
			Dim returnString As String = String.Empty

			If ProviderType.Code = 0 Then
				returnString = ProviderType.Name
			Else
				For Each resource As PlanTemplateResource In MasterTemplate.Resources
					If ProviderType.Code > 2000 Then
						For Each aService As Service In resource.Services
							For Each extension As ServiceExtension In aService.Extensions
								If String.Compare(ProviderGuid.ToString, extension.ProviderGuid.ToString, True, Globalization.CultureInfo.InvariantCulture) = 0 AndAlso ProviderType.Code = extension.Type.Code AndAlso OnlineServiceType.Code = extension.OnlineServiceType.Code Then
									returnString = extension.ProviderFriendlyName
									Exit For
								End If
							Next
							If returnString.Length <> 0 Then
								Exit For
							End If
						Next
					Else

						If String.Compare(ProviderGuid.ToString, resource.ProviderGuid.ToString, True, Globalization.CultureInfo.InvariantCulture) = 0 AndAlso ProviderType.Code = resource.Type.Code AndAlso OnlineServiceType.Code = resource.OnlineServiceType.Code Then
							' A matching resource must hold at least one service; the first
							' one supplies the name.
							returnString = resource.Services(0).ProviderFriendlyName
							Exit For

						End If
					End If


				Next

			End If

			Return returnString

		End Get
	End Property

	''' <summary>
	''' Loaded from the database on first use unless SetParent supplied it. The lookup repeats
	''' on every access while the field stays Nothing.
	''' </summary>
	Private ReadOnly Property ParentTemplate() As PlanTemplate
		Get
			If _planTemplate Is Nothing Then
				PlanTemplateEngine.GetPlanTemplate(Me._planTemplateId, Me._planTemplate)
			End If

			Return Me._planTemplate
		End Get
	End Property
	''' <summary>
	''' Climbs from the parent template while ResourcesInherited is True, so the result is the
	''' nearest ancestor that holds its own resources. The chain must end in such a template for
	''' the loop to stop.
	''' </summary>
	Private ReadOnly Property MasterTemplate() As PlanTemplate
		Get
			Dim template As PlanTemplate = ParentTemplate
			Do While template.ResourcesInherited = True
				template = template.ParentPackage.ParentPlan.ParentTemplate
			Loop
			Return template
		End Get

	End Property


	''' <summary>
	'''   Gets the current limit usage.
	''' </summary>
	''' <value>
	'''   A <see cref="long"/> containing the current limit usage.
	''' </value>
	Public ReadOnly Property Usage() As Long
		Get
			' Sums the usage of the parent template's direct domains and plans that match this
			' limit's name, provider guid and provider type code. The online service type is
			' not part of the match. Domain usages 3 and 5 with a plan usage of 10 give 18.
			Dim totalUsage As Long = 0

			For Each aLimit As OnlineServiceLimit In ParentTemplate.DirectDomains.GetLimits(Me.Name, Me.ProviderGuid, Me.ProviderType.Code)
				totalUsage += aLimit.Usage
			Next
			For Each aLimit As PlanLimit In ParentTemplate.Plans.GetLimits(Me.Name, Me.ProviderGuid, Me.ProviderType.Code)
				totalUsage += aLimit.Usage
			Next
			Return totalUsage
		End Get
	End Property

	''' <summary>
	'''   Gets a boolean value representing if this Limit has been installed.
	''' </summary>
	Friend ReadOnly Property IsInstalled() As Boolean
		Get
			Return Me._isInstalled
		End Get
	End Property

	''' <summary>
	''' Adds the owning template id so the same limit under different templates keeps distinct
	''' keys; a base key K under template 12 becomes K|12.
	''' </summary>
	Public Overrides ReadOnly Property Key() As String
		Get
			Return MyBase.Key & "|" & Me._planTemplateId
		End Get
	End Property

#End Region

#Region "Methods"

	''' <summary>
	'''   Sets the parent object.
	''' </summary>
	''' <param name="PlanTemplateRef">
	'''   A <see cref="PlanTemplate" /> object.
	''' </param>
	''' <remarks>
	'''   This method is marked internal and can only be called from within the context of the current assembly.
	''' </remarks>
	Friend Sub SetParent(ByRef PlanTemplateRef As PlanTemplate)
		' Lets a loader share the parent it already holds, so ParentTemplate needs no database
		' lookup.
		Me._planTemplate = PlanTemplateRef
	End Sub

	''' <summary>
	'''   Deletes an existing Limit.
	''' </summary>
	''' <returns>
	'''   A <see cref="Result" /> object containing the success or failure of the method wrapped in the <see cref="Response" /> object.
	''' </returns>
	Friend Overrides Function Delete() As SOLTAVIK.Helm.Response.Result
		Dim returnResponse As SOLTAVIK.Helm.Response.Result = Nothing

		Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", Me.CLASS_NAME, "Delete", String.Format("Attempting to delete the Plan Template Limit {0}.", Me.Key))

		' IsDeleted is set only when the base delete reports Success. On any other status the
		' object stays as it was.
		returnResponse = MyBase.Delete()
		If returnResponse.Status = ResponseStatus.Success Then
			Me.IsDeleted = True
		End If

		Return returnResponse
	End Function

#End Region

End Class
