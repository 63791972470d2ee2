' Models an account's deferred payment type as a change-tracked data object, and keeps a
' collection of them keyed by id that loads missing entries on demand. Property setters raise
' IsDirty only on a real change. Save and Delete run the base-class step first, then check a named
' permission, then pass the object to DeferredPaymentTypeEngine and turn the outcome into a Result
' with fixed response codes. Status lookups go through DeferredPaymentStatusEngine, and
' StatusSummary and InitialStatus are built on the collection it fills. The collection looks
' entries up by the id as a string, which matches the Key override.
Option Strict On
Option Explicit On

Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Threading
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Helm.Broker

Namespace Billing


#Region "DeferredPaymentType"

    ''' <summary>
    ''' Sealed data object whose new-versus-existing state depends only on the id passed to its
    ''' constructor, and whose persistence is handed to DeferredPaymentTypeEngine.
    ''' </summary>
    Public NotInheritable Class DeferredPaymentType
        Inherits HelmDataObject

        ' -- CLASS MEMBERS.
        Private Const ClassName As String = "DeferredPaymentType"

        ''' <summary>
        ''' Holds -1 until a successful Save replaces it with the integer the engine returns; Key
        ''' reads from this field.
        ''' </summary>
        Private _DeferredPaymentTypeId As Integer
        Private _accountId As Integer
        Private _Description As String
        Private _Instructions As String
        Private _enabled As Boolean
        Private _iconName As String
#Region " Constructors "
        ''' <summary>
        ''' Friend, so only code in this assembly can build instances; fields are set directly, so a
        ''' freshly built object is not marked dirty.
        ''' </summary>
        Friend Sub New(ByVal DeferredPaymentTypeId As Integer, ByVal AccountId As Integer, ByVal Description As String, ByVal Instructions As String, ByVal Enabled As Boolean, ByVal IconName As String, ByVal CreationDate As DateTime, ByVal LastModifiedDate As DateTime)
            MyBase.New(CreationDate, LastModifiedDate)
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
            _DeferredPaymentTypeId = DeferredPaymentTypeId
            _accountId = AccountId
            _Description = Description
            _Instructions = Instructions
            _enabled = Enabled
            _iconName = IconName
            ' IsNew is computed only here, from the id as passed in, so a type built with id 5 is
            ' treated as existing even if it was never stored.
            IsNew = (_DeferredPaymentTypeId = -1) 'For new DeferredPaymentType objects the Id will equal -1.
        End Sub
#End Region

#Region " Properties "

        Public ReadOnly Property DeferredPaymentTypeId() As Integer
            Get
                Return _DeferredPaymentTypeId
            End Get
        End Property


        Public Property AccountId() As Integer
            Get
                Return _accountId
            End Get
            Set(ByVal Value As Integer)
                ' Only a changed value sets IsDirty, so assigning the current value again does not
                ' force a later Save to reach the engine.
                If Value <> _accountId Then
                    _accountId = Value
                    IsDirty = True
                End If
            End Set
        End Property

        Public Property Description() As String
            Get
                Return _Description
            End Get
            Set(ByVal Value As String)
                ' VB string <> treats Nothing and "" as equal, so changing Description from
                ' Nothing to "" leaves IsDirty unchanged; the Instructions and IconName setters
                ' behave the same way.
                If Value <> _Description Then
                    _Description = Value
                    IsDirty = True
                End If
            End Set
        End Property

        Public Property Instructions() As String
            Get
                Return _Instructions
            End Get
            Set(ByVal Value As String)
                If Value <> _Instructions Then
                    _Instructions = Value
                    IsDirty = True
                End If
            End Set
        End Property

        Public Property Enabled() As Boolean
            Get
                Return _enabled
            End Get
            Set(ByVal Value As Boolean)
                If Value <> _enabled Then
                    _enabled = Value
                    IsDirty = True
                End If
            End Set
        End Property

        Public Property IconName() As String
            Get
                Return _iconName
            End Get
            Set(ByVal Value As String)
                If Value <> _iconName Then
                    _iconName = Value
                    IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Builds a fresh status collection on every read and returns that collection's
        ''' StatusSummary, so each access goes through DeferredPaymentStatusEngine again.
        ''' </summary>
        Public ReadOnly Property StatusSummary() As Result
            Get
                Return DeferredPaymentStatuss().StatusSummary
            End Get
        End Property

        ''' <summary>
        ''' The id as text, which DeferredPaymentTypeCollection.Contains uses for lookup; an unsaved
        ''' object has the key "-1".
        ''' </summary>
        Public Overrides ReadOnly Property Key() As String
            Get
                Return _DeferredPaymentTypeId.ToString()
            End Get
        End Property

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Order: base Save, a change check, the permission check, the timestamp, then the engine
        ''' save; each step runs only if the earlier one allowed it.
        ''' </summary>
        Public Function Save() As Result
            Dim dirty As Boolean = IsDirty
            Dim result As Result = Nothing
            Dim ex As Exception
            Dim authorized As Boolean

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save Deferred Payment Type Id {0}.", _DeferredPaymentTypeId))
            ' The base-class result is the starting Result; if its status is not Success it is
            ' returned unchanged and no permission or engine call is made.
            result = MyBase.Save()

            ' Neither dirty nor new means nothing to store, yet the call still reports Success
            ' with response code 1, the same code as a real save.
            If result.Status = ResponseStatus.Success Then

                'First, let's see if the Deferred Payment Type actually needs to be saved
                If Not (IsDirty OrElse IsNew) Then
                    'there are no changes to the Deferred Payment Type so no need to save
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Deferred Payment Type Id {0}. A save is not required.", _DeferredPaymentTypeId))
                    result.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentTypeSuccess", String.Format("Instructions={0}", _Instructions))
                Else
                    'Check if the user has permission to perform the Save
                    authorized = PermissionEngine.GetInstance.CheckPermission("UpdateDeferredPayment")

                    ' The permission check is skipped for the unchanged case above, so a caller
                    ' without "UpdateDeferredPayment" still gets Success when nothing changed.
                    If authorized Then
                        Try
                            'Set Last Modified Time to current time
                            LastModifiedDateUTC = DateTime.UtcNow
                            ' The engine's Result replaces the base result, so a non-Success
                            ' engine status is returned as is, without the response set below.
                            result = DeferredPaymentTypeEngine.GetInstance.Save(Me)
                            If result.Status = ResponseStatus.Success Then
                                'set the data object Id with the Identity value from the newly saved Deferred Payment Type
                                result.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentTypeSuccess")
                                ' The new id is read after SetResponse, from the same Result
                                ' object, and is assigned even when the object was not new.
                                _DeferredPaymentTypeId = result.GetInteger
                            End If
                        Catch ex
                            ' Exceptions are caught and turned into a Failure with code 4; the
                            ' stack trace goes into AdvancedErrors and is not rethrown.
                            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Deferred Payment Type.", ex.Message))
                            result.SetResponse(ResponseStatus.Failure, 4, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentTypeError")
                            result.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Deferred Payment Type: {0}.", ex.StackTrace)
                        End Try
                    Else
                        ' Outside the Try: the current principal must be a UserPrincipal whose
                        ' Identity is a UserIdentity, or the cast throws to the caller before
                        ' SecurityError is set.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Deferred Payment Type.", CType(CType(Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))
                        result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                    End If
                End If
            End If

            Return result
        End Function


        ''' <summary>
        ''' Same layout as Save but with no change check: base Delete, the "DeleteDeferredPayment"
        ''' permission, then the engine; response code 2 means success and 5 means failure.
        ''' </summary>
        Public Overrides Function Delete() As Result
            Dim result As Result = Nothing
            Dim deleteResult As Result = Nothing
            Dim ex As Exception
            Dim authorized As Boolean

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Deferred Payment Type Id: {0}.", _DeferredPaymentTypeId))
            result = MyBase.Delete()

            If result.Status = ResponseStatus.Success Then

                'Check if the user has permission to perform the delete
                authorized = PermissionEngine.GetInstance.CheckPermission("DeleteDeferredPayment")

                If authorized Then
                    Try
                        ' The engine result is kept separate, so the outer result keeps the base
                        ' response until one of the branches below overwrites it.
                        deleteResult = DeferredPaymentTypeEngine.GetInstance.Delete(Me)

                        If deleteResult.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Deferred Payment Type Id: {0}.", _DeferredPaymentTypeId))
                            result.SetResponse(ResponseStatus.Success, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentTypeSuccess", String.Format("Instructions={0}", _Instructions))
                            ' IsDeleted is raised only after the engine reports Success; a failure
                            ' or exception leaves it unchanged.
                            IsDeleted = True
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Deferred Payment Type Id: {0}).", _DeferredPaymentTypeId))
                            result.SetResponse(ResponseStatus.Failure, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentTypeError", String.Format("Instructions={0}", _Instructions))
                            ' The engine's own Result is attached as a child, so the caller can
                            ' see why the engine refused the delete under the Failure response.
                            result.AppendChild(deleteResult)
                        End If
                    Catch ex
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the Deferred Payment Type.", ex.Message))
                        result.SetResponse(ResponseStatus.Failure, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentTypeError", String.Format("Instructions={0}", _Instructions))
                        result.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Deferred Payment Type: {0}.", ex.StackTrace)
                    End Try
                Else
                    ' Same cast requirement as in Save: a principal of another type throws here
                    ' instead of returning SecurityError.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Deferred Payment Type.", CType(CType(Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))
                    result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If
            End If

            Return result
        End Function

        ' This function retrieves a collection of Deferred Payment Statuses 
        ' by calling the underlying DeferredPaymentStatusEngine.
        Public Function DeferredPaymentStatuss() As DeferredPaymentStatusCollection
            ' The engine's Result is assigned but never returned, so callers get only the
            ' collection and cannot see the engine's status.
            Dim result As New Result
            Dim collection As DeferredPaymentStatusCollection = Nothing
            Dim statusEngine As DeferredPaymentStatusEngine

            statusEngine = DeferredPaymentStatusEngine.GetInstance
            ' The engine fills the collection through the ByRef argument; whatever it assigns,
            ' possibly Nothing, is returned.
            result = statusEngine.GetDeferredPaymentStatuss(DeferredPaymentTypeId, collection)
            Return collection
        End Function

        ' This function retrieves a Deferred Payment Status by 
        ' calling the underlying DeferredPaymentStatusEngine.
        Public Function DeferredPaymentStatus(ByVal DeferredPaymentStatusId As Integer) As DeferredPaymentStatus
            Dim result As New Result
            Dim dataObject As DeferredPaymentStatus = Nothing
            Dim statusEngine As DeferredPaymentStatusEngine

            ' Looks the status up by its own id only; the id of this payment type plays no part in
            ' the lookup.
            statusEngine = DeferredPaymentStatusEngine.GetInstance
            result = statusEngine.GetDeferredPaymentStatus(DeferredPaymentStatusId, dataObject)
            Return dataObject
        End Function

        ' This function retrieves the initial Deferred Payment Status by 
        ' calling the underlying DeferredPaymentStatusEngine.
        Public Function InitialStatus() As DeferredPaymentStatus
            Dim statuses As DeferredPaymentStatusCollection
            Dim initialDeferredPaymentStatus As DeferredPaymentStatus

            ' Uses Count and For Each directly, so this needs DeferredPaymentStatuss to return a
            ' collection object, even if it is empty.
            statuses = Me.DeferredPaymentStatuss()

            ' An empty status list is technically possible.
            initialDeferredPaymentStatus = Nothing

            ' Let's initialize this to the first member in the database, or
            ' if there is no status, let it remain NULL.
            If statuses.Count > 0 Then
                ' Fallback order: a status flagged InitialStatus wins, else the first status, else
                ' Nothing. For [A, B flagged, C] the result is B; for [A, B] with no flag it is A.
                initialDeferredPaymentStatus = statuses(0)
            End If

            ' Now let's see if there is one that is designated as the initial
            ' state (though there should only be ONE).
            For Each status As DeferredPaymentStatus In statuses
                ' The first flagged status found is returned, so when several are flagged, the one
                ' earliest in the collection wins.
                If status.InitialStatus Then
                    Return status
                End If
            Next

            Return initialDeferredPaymentStatus
        End Function

#End Region

    End Class
#End Region

#Region "DeferredPaymentTypeCollection"
    ''' <summary>
    ''' Typed list of DeferredPaymentType, looked up by id string through the base list.
    ''' </summary>
    Public NotInheritable Class DeferredPaymentTypeCollection
        Inherits HelmObjectList(Of DeferredPaymentType)

        Private Const ClassName As String = "DeferredPaymentTypeCollection"


        Public Sub New()
            MyBase.New()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub

        ''' <summary>
        ''' Shadows the base indexer only to return the typed item; an out-of-range index behaves as
        ''' the base Item does.
        ''' </summary>
        Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) As DeferredPaymentType
            Get
                Return MyBase.Item(Index)
            End Get
        End Property

        ''' <summary>
        ''' Acts as a read-through cache: a hit is returned from the list, and a miss is loaded from
        ''' DeferredPaymentTypeEngine and added so later reads find it.
        ''' </summary>
        Public Shadows ReadOnly Property Entry(ByVal DeferredPaymentTypeId As Integer) As DeferredPaymentType
            Get
                Dim paymentType As DeferredPaymentType = Nothing
                Dim result As Result = Nothing
                Dim ex As Exception

                Try
                    ' Contains fills paymentType through ByRef on a hit, so no engine call is made
                    ' for ids already in the list.
                    If Contains(DeferredPaymentTypeId, paymentType) = False Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Deferred Payment Type Id {0} is not in the collection. Attempting to retrieve the Deferred Payment Type from the database.", DeferredPaymentTypeId))
                        result = DeferredPaymentTypeEngine.GetInstance.GetDeferredPaymentType(DeferredPaymentTypeId, paymentType)

                        ' Only a successful load that produced an object is added; otherwise the
                        ' return value is whatever the engine left in paymentType.
                        If result.Status = ResponseStatus.Success AndAlso paymentType IsNot Nothing Then
                            Add(paymentType)
                        End If
                    End If
                Catch ex
                    ' Exceptions are logged and swallowed, so a failed lookup reaches the caller
                    ' only as a returned value, possibly Nothing.
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Deferred Payment Type Id {1} from the collection.", ex.Message, DeferredPaymentTypeId))
                End Try

                Return paymentType
            End Get
        End Property

        ''' <summary>
        ''' Counts items whose StatusSummary reports Success, not items whose Enabled property is
        ''' True, and each item triggers its own status-engine lookup.
        ''' </summary>
        Public ReadOnly Property EnabledCount() As Integer
            Get
                Dim result As Result

                EnabledCount = 0

                For Each item As DeferredPaymentType In Me
                    result = item.StatusSummary
                    ' For three items whose summaries come back Success, Failure and Success, the
                    ' property returns 2.
                    If result.Status = ResponseStatus.Success Then
                        EnabledCount = EnabledCount + 1
                    End If
                Next
            End Get
        End Property

        ' This method serves as a get by Primary Key.
        Public Shadows Function Contains(ByVal DeferredPaymentTypeId As Integer, ByRef DeferredPaymentTypeRef As DeferredPaymentType) As Boolean
            ' Turns the integer id into the string form used by the Key override, so id 42 is
            ' found under "42".
            Return MyBase.Contains(DeferredPaymentTypeId.ToString, DeferredPaymentTypeRef)
        End Function

        Public Function Create(ByVal AccountId As Integer, ByVal Instructions As String, ByVal Description As String, ByVal Enabled As Boolean, ByVal IconName As String, ByRef DeferredPaymentTypeRef As DeferredPaymentType) As Result
            Dim result As Result
            ' The engine gets Description before Instructions, the reverse of this method's own
            ' parameter order, so named arguments help when calling either one.
            result = DeferredPaymentTypeEngine.GetInstance.Create(AccountId, Description, Instructions, Enabled, IconName, DeferredPaymentTypeRef)
            If result.Status = ResponseStatus.Success Then
                ' The new object joins the list only when the engine reports Success; on failure
                ' the list is unchanged, while DeferredPaymentTypeRef holds whatever the engine
                ' set.
                Add(DeferredPaymentTypeRef)
            End If
            Return result
        End Function

        Public Function Delete(ByVal DeferredPaymentTypeId As Integer) As Result
            Dim deletedDeferredPaymentType As DeferredPaymentType
            Dim result As Result = Nothing

            deletedDeferredPaymentType = Nothing

            ' Only ids already in the list can be deleted here, and no Remove is called; on
            ' success the item only has IsDeleted set by its own Delete.
            If Contains(DeferredPaymentTypeId, deletedDeferredPaymentType) Then
                result = deletedDeferredPaymentType.Delete

            Else
                'DeferredPaymentTypeId did not exist in collection - flag it as an error
                result = New Result()
                ' A missing id yields a bare Result whose status is Failure, with no response code
                ' or message set.
                result.Status = ResponseStatus.Failure
            End If
            Return result
        End Function

    End Class
#End Region

End Namespace
