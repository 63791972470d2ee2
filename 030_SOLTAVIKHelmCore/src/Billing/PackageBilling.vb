' Gives the billing view of one package, known only by its id. The parent package is fetched
' through PackageEngine on first use and then reused. Its recurring transactions come from
' filtering the account-wide recurring-transaction collection on PackageId. That filtered
' collection is rebuilt on every read.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics

Namespace Billing
    Public NotInheritable Class PackageBilling : Inherits SOLTAVIK.Base.HelmObjectBase

        'Properties
        Private Const ClassName As String = "PackageBilling"
        ''' <summary>
        ''' Identifies the package to load and is also returned as the Key.
        ''' </summary>
        Private _packageId As Integer
        'Package Engine variables
        Private _parentPackage As Package = Nothing

#Region " Constructors "

#Region " New "
        Friend Sub New(ByVal PackageId As Integer)
            MyBase.New()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

            _packageId = PackageId
        End Sub


#End Region

#End Region

#Region " Public Methods "

#Region " Get... "
        '''<Summary>
        ''' RecurringTransactions
        '''</Summary>
        Public ReadOnly Property RecurringTransactions() As RecurringTransactionCollection
            Get
                ' A new collection is built on each read, so later changes to the account's list
                ' appear on the next access.
                Dim Response As New RecurringTransactionCollection()

                'Create a filter and add the criteria
                Dim Filter As New HelmCollectionFilter()
                With ParentPackage.ParentAccount.Billing.RecurringTransactions
                    ' The criterion compares PackageId against the parent package's own id
                    ' rendered as text.
                    Filter.Criteria.Add(New HelmCollectionFilterCriteria("PackageId", FilterOperators.Equals, ParentPackage.PackageId.ToString))
                    .Filter(Filter, Response)
                End With

                Return Response
            End Get
        End Property
#End Region

#End Region

#Region " Friend Properties / Parent Object "

        ''' <summary>
        ''' Calls PackageEngine.GetPackage
        ''' </summary>
        Friend ReadOnly Property ParentPackage() As Package
            Get
                ' The package is fetched once and cached. If GetPackage leaves the field Nothing,
                ' the next access asks the engine again.
                If _parentPackage Is Nothing Then
                    SOLTAVIK.Helm.Core.PackageEngine.GetPackage((_packageId), _parentPackage)
                End If

                Return _parentPackage
            End Get
        End Property

#End Region

#Region " Key "

        Public Overrides ReadOnly Property Key() As String
            Get
                Return _packageId.ToString()
            End Get
        End Property

#End Region
    End Class

End Namespace
