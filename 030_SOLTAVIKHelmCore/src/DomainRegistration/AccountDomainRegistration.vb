' Wraps one account's domain registrations and their extension records, loading each collection
' from its engine singleton on first access and caching it in a field for later calls. The
' parameterless and one-argument DomainRegistrations properties both pass through to the
' two-argument form, and the default indexer looks entries up through that same cache. On a cache
' hit, the stored collection has Clean called on it instead of being reloaded, so only a null
' field or forceRefresh causes a new fetch.
Imports SOLTAVIK.Helm.Core.DomainRegistration
Imports SOLTAVIK.Helm.Diagnostics
Namespace DomainRegistration
    Public NotInheritable Class AccountDomainRegistration
#Region " Class Member Declarations "
        Private Const ClassName As [String] = "AccountDomainRegistration"
        Private Const ASSEMBLY_NAME As [String] = "HelmCore"
        ''' <summary>
        ''' Fixed at construction and passed to every engine call and to each Entry lookup.
        ''' </summary>
        Private _accountId As [Int32]
        Private _account As SOLTAVIK.Helm.Core.Account = Nothing

        ''' <summary>
        ''' Stays Nothing until the first DomainRegistrations access, and is replaced by a new
        ''' collection on each refresh.
        ''' </summary>
        Private _domainRegistrationCollection As SOLTAVIK.Helm.Core.DomainRegistration.DomainRegistrationCollection = Nothing
        Private _domainRegistrationExtCollection As SOLTAVIK.Helm.Core.DomainRegistration.DomainRegistrationExtCollection = Nothing
#End Region


#Region " Constructors "
        ''' <summary>
        ''' Friend, so only code in the same assembly can create instances.
        ''' </summary>
        Friend Sub New(ByVal AccountId As [Int32])
            MyBase.New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
            _accountId = AccountId

        End Sub

#End Region

#Region " Functions "
        Default Public ReadOnly Property GetDomainRegistration(ByVal DomainRegistrationID As [Int32]) As DomainRegistration
            Get
                ' Goes through the parameterless property, so a first access here loads the
                ' collection with child registrations included.
                Return DomainRegistrations.Entry(DomainRegistrationID, _accountId)
            End Get
        End Property
        Public ReadOnly Property DomainRegistrations() As DomainRegistrationCollection
            Get
                ' Defaults to including registrations that belong to child accounts.
                Return DomainRegistrations(True)
            End Get
        End Property

        ''' <summary>
        ''' This is an override of DomainRegistrations(Boolean GetAllChildDomainRegistrations) 
        ''' To return all DomainRegistrations including the children
        ''' </summary>
        Public ReadOnly Property DomainRegistrations(ByVal GetAllChildDomainRegistrations As [Boolean]) As DomainRegistrationCollection
            Get
                Return DomainRegistrations(GetAllChildDomainRegistrations, False)
            End Get
        End Property

        ''' <summary>
        ''' Note that this is used in SOLTAVIK.Helm.Web.Admin - delete pages as well
        ''' so it is not marked as obsolte but it is deemed to be un-neccessary an unwanted method
        ''' </summary>
        ''' <param name="GetAllChildDomainRegistrations"></param>
        ''' <param name="forceRefresh">By default, no. If true, the collection is forced to be re-populated</param>
        Public ReadOnly Property DomainRegistrations(ByVal GetAllChildDomainRegistrations As [Boolean], ByVal forceRefresh As Boolean) As DomainRegistrationCollection
            Get
                ' The filter flag only takes effect while loading. If the first call passes False
                ' and a later call passes True, the later call still gets the set without children
                ' unless forceRefresh is set.
                If _domainRegistrationCollection Is Nothing OrElse forceRefresh Then
                    Dim domainRegs As List(Of DomainRegistration)
                    Dim dr As DomainRegistration
                    _domainRegistrationCollection = New DomainRegistrationCollection()
                    DomainRegistrationEngine.GetInstance().GetDomainRegistrations(_accountId, _domainRegistrationCollection)
                    ' Registrations with a positive ChildAccountId are first gathered into a
                    ' separate list and then removed in a second loop. Removing items from a
                    ' collection while a For Each is enumerating it would invalidate the
                    ' enumeration.
                    If Not GetAllChildDomainRegistrations Then
                        domainRegs = New List(Of DomainRegistration)
                        For Each dr In _domainRegistrationCollection
                            If dr.ChildAccountId > 0 Then domainRegs.Add(dr)
                        Next
                        For Each dr In domainRegs
                            _domainRegistrationCollection.Remove(dr)
                        Next
                    End If
                Else
                    _domainRegistrationCollection.Clean()
                End If
                Return _domainRegistrationCollection
            End Get
        End Property

        Public ReadOnly Property GetDomainRegistrationExt(ByVal DomainRegistrationExtID As [Int32]) As DomainRegistrationExt
            Get
                ' The ID is applied to the default member of the cached extension collection,
                ' which loads it first if needed.
                Return GetDomainRegistrationExts(DomainRegistrationExtID)
            End Get
        End Property
        Public ReadOnly Property GetDomainRegistrationExts() As DomainRegistrationExtCollection
            Get
                ' Unlike the registration collection, there is no refresh option here. Once
                ' loaded, this instance never fetches the extensions again.
                If _domainRegistrationExtCollection Is Nothing Then
                    _domainRegistrationExtCollection = New DomainRegistrationExtCollection()
                    ' Get all DomainRegistrations for this Account
                    DomainRegistrationExtEngine.GetInstance().GetAccountDomainRegistrationExts(_accountId, _domainRegistrationExtCollection)
                Else
                    _domainRegistrationExtCollection.Clean()
                End If
                Return _domainRegistrationExtCollection
            End Get
        End Property

#End Region
    End Class
End Namespace
