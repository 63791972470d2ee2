Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm
Imports SOLTAVIK.Base

''' <summary>
''' Defines the SOLTAVIK.Helm.Core.Template class.
''' </summary>
Public MustInherit Class Template
	Inherits HelmDataObject

#Region " Member Variables "
	Private Const ClassName As String = "Template"
	''' <summary>
	''' The default DNS template ID.
	''' </summary>
	''' <remarks>This is used for persistence purposes and seguing into the correct state on any 
	''' informational manner.</remarks>
	Protected p_dnsTemplateId As Integer
	''' <summary>
	''' The DNS record name.
	''' </summary>
	Private _dnsRecordName As String
	''' <summary>
	''' The DNS record data.
	''' </summary>
	Private _dnsRecordData As String
	''' <summary>
	''' The DNS record preference.
	''' </summary>
	Private _dnsRecordPreference As Integer
	''' <summary>
	''' The DNS template type.
	''' </summary>
	Private _templateType As DnsTemplateTypeEnum
#End Region

#Region " Constructors "
	''' <summary>
	''' Creates a new object instance of the SOLTAVIK.Helm.Core.Template class.
	''' </summary>
	''' <param name="DnsTemplateId">The template id.</param>
	''' <param name="DnsRecordName">The DNS record name.</param>
	''' <param name="DnsRecordData">The DNS record data.</param>
	''' <param name="DnsRecordPreference">The DNS record preference.</param>
	''' <param name="TemplateType">The template type.</param>
	''' <param name="CreationDate">The date the object was created.</param>
	''' <param name="LastModifiedDate">The date the object was last modified.</param>
	''' <remarks>This constructor should only be used for instantiating objects that
	''' are derived from this object.</remarks>
	Friend Sub New(ByVal DnsTemplateId As Integer, ByVal DnsRecordName As String, ByVal DnsRecordData As String, ByVal DnsRecordPreference As Integer, ByVal TemplateType As DnsTemplateTypeEnum, ByVal CreationDate As DateTime, ByVal LastModifiedDate As DateTime)

		MyBase.New(CreationDate, LastModifiedDate)

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

		p_dnsTemplateId = DnsTemplateId
		_dnsRecordName = DnsRecordName
		_dnsRecordData = DnsRecordData
		_dnsRecordPreference = DnsRecordPreference
		_templateType = TemplateType
		' An id of -1 marks a template that has not been stored yet.
		IsNew = (p_dnsTemplateId = -1)

	End Sub
#End Region

#Region " Properties "
	''' <summary>
	''' Get - the template id.
	''' </summary>
	Public ReadOnly Property DnsTemplateId() As Integer
		Get
			Return p_dnsTemplateId
		End Get
	End Property
	''' <summary>
	''' Get / Set - the DNS record name.
	''' </summary>
	Public Property DnsRecordName() As String
		Get
			Return _dnsRecordName
		End Get
		Set(ByVal Value As String)

			' The value changes only if it differs, compared case-sensitively, and the current
			' user holds UpdatePlanTemplate. Otherwise the assignment is silently ignored and
			' IsDirty stays as it was. Because of AndAlso, the permission is only checked for an
			' actual change.
			If Not String.Compare(Value, _dnsRecordName, False) = 0 AndAlso PermissionEngine.GetInstance.CheckPermission("UpdatePlanTemplate") Then

				_dnsRecordName = Value
				IsDirty = True

			End If

		End Set
	End Property
	''' <summary>
	''' Get / Set - the DNS record data.
	''' </summary>
	Public Overridable Property DnsRecordData() As String
		Get
			Return _dnsRecordData
		End Get
		Set(ByVal Value As String)

			' Same rule as DnsRecordName. An override of this property has to apply the permission
			' check and the IsDirty flag itself.
			If Not String.Compare(Value, _dnsRecordData, False) = 0 AndAlso PermissionEngine.GetInstance.CheckPermission("UpdatePlanTemplate") Then

				_dnsRecordData = Value
				IsDirty = True

			End If

		End Set
	End Property
	''' <summary>
	''' Get / Set - the DNS record preference.
	''' </summary>
	Public Property DnsRecordPreference() As Integer
		Get
			Return _dnsRecordPreference
		End Get
		Set(ByVal Value As Integer)

			' Same rule as DnsRecordName; a refused change raises no error.
			If Not Value = _dnsRecordPreference AndAlso PermissionEngine.GetInstance.CheckPermission("UpdatePlanTemplate") Then

				_dnsRecordPreference = Value
				IsDirty = True

			End If

		End Set
	End Property
	''' <summary>
	''' Get / Set - the DNS template type.
	''' </summary>
	Public Property TemplateType() As DnsTemplateTypeEnum
		Get
			Return _templateType
		End Get
		Set(ByVal Value As DnsTemplateTypeEnum)

			If Not Value = _templateType AndAlso PermissionEngine.GetInstance.CheckPermission("UpdatePlanTemplate") Then

				_templateType = Value
				IsDirty = True

			End If

		End Set
	End Property
	''' <summary>
	''' Get - the unique object key.
	''' </summary>
	Public Overrides ReadOnly Property Key() As String
		Get
			' The id as a string, e.g. 12 becomes "12". TemplateCollection.Contains passes ids in
			' this same form.
			Return CStr(p_dnsTemplateId)
		End Get
	End Property
#End Region

#Region " Methods "
	''' <summary>
	''' Changes the template id to the one provided.
	''' </summary>
	''' <param name="TemplateId">The new template id.</param>
	Friend Sub ResequenceTemplateId(ByVal TemplateId As Integer)

		' Sets the id directly, without the permission check and without marking the template
		' dirty or changing IsNew.
		p_dnsTemplateId = TemplateId

	End Sub
#End Region

End Class
