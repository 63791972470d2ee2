Imports SOLTAVIK.Base

 
''' <summary>
''' List of plan template limits, looked up by index or by each limit's Key.
''' </summary>
Public NotInheritable Class PlanTemplateLimitCollection
      Inherits HelmObjectList(Of PlanTemplateLimit)

#Region "Members"

	''' <summary>
	'''   Identifies the name of the class.
	''' </summary>
	''' <remarks>
	'''   Used by the logging methods to identify the source of the log entry.
	''' </remarks>
	Private Const CLASS_NAME As String = "PlanTemplateLimitCollection"

#End Region

#Region "Constructors"

	''' <summary>
	'''   Initializes a new instance of the <see cref="PlanTemplateLimitCollection" /> class.
	''' </summary>
       Public Sub New()
           Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", Me.CLASS_NAME, "Constructor", "Creating a new object instance.")
       End Sub

#End Region

#Region "Properties"

	''' <summary>
	'''   Gets an instance of the <see cref="PlanTemplateLimit" /> class identified by the specified index.
	''' </summary>
	''' <param name="Index">
	'''   An <see cref="integer" /> containing an index.
	''' </param>
	''' <returns>
	'''   An instance of the <see cref="PlanTemplateLimit" /> class.
	''' </returns>
	Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As PlanTemplateLimit
		Get
			Return MyBase.Item(Index)
		End Get
	End Property

	''' <summary>
	'''   Gets an instance of the <see cref="PlanTemplateLimit" /> class identified by the specified key.
	''' </summary>
	''' <param name="Key">
	'''   A <see cref="string" /> containing a key.
	''' </param>
	''' <returns>
	'''   An instance of the <see cref="PlanTemplateLimit" /> class.
	''' </returns>
	Public Shadows ReadOnly Property Entry(ByVal Key As String) As PlanTemplateLimit
		Get
			Return MyBase.Entry(Key)
		End Get
	End Property

	#End Region

#Region "Methods"

	''' <summary>
	'''   Gets the total current limit usage for each item in the collection.
	''' </summary>
	''' <value>
	'''   A <see cref="long"/> containing the current limit usage.
	''' </value>
	Friend ReadOnly Property TotalUsage() As Long
		Get
			' Each item's Usage walks its template's domains and plans, so the cost grows with
			' both. An empty collection gives 0.
			Return (From aLimit As PlanTemplateLimit In Me Select aLimit.Usage).Sum()
		End Get
	End Property

	''' <summary>
	'''   Checks the collection for a specific key.
	''' </summary>
	''' <param name="LimitName">
	'''   A <see cref="string" /> containing the codename for a Client Limit.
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
	''' <param name="PlanTemplateId">
	'''   An <see cref="integer" /> containing the Plan Template Id.
	''' </param>
	''' <param name="PlanTemplateLimitRef">
	'''   A <see cref="PlanTemplateLimit" /> object.
	''' </param>
	''' <returns>
	'''   A <see cref="boolean" /> value indicating whether or not the key was found.
	''' </returns>
	Public Overloads Function Contains(ByVal LimitName As String, ByVal ProviderGuid As Guid, ByVal ProviderTypeCode As Integer, ByVal OnlineServiceTypeCode As Integer, ByVal PlanTemplateId As Integer, ByRef PlanTemplateLimitRef As PlanTemplateLimit) As Boolean
           ' The guid is upper-cased, and the online service type code is followed directly by
           ' the template id with no separator, so codes 4 and 12 give a key ending in |412. The
           ' lookup finds an item only when its stored key has exactly this form.
           Return Me.Contains(LimitName & "|" & ProviderGuid.ToString.ToUpper & "|" & ProviderTypeCode & "|" & OnlineServiceTypeCode & PlanTemplateId, PlanTemplateLimitRef)
	End Function

#End Region

End Class
