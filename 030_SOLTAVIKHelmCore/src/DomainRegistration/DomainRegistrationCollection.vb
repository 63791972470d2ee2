Imports System
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Core.DomainRegistration.Enumerators
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Namespace DomainRegistration
#Region " Domain Registration Collection "

 ''' <summary>
 ''' Represents the collection of domain registrations.
 ''' </summary>

    Public Class DomainRegistrationCollection : Inherits HelmObjectList(Of DomainRegistration)
        Private Const CLASS_NAME As String = "DomainRegistrationCollection"

#Region " Constructors "
        ''' <summary>
        ''' The component default constructor to create a new DomainRegistrationCollection instance.
        ''' </summary>
        Public Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
        End Sub

#End Region

#Region " Properties "
        ''' <summary>
        ''' Gets the domain registration at the given position in the collection.
        ''' </summary>
        ''' <param name="Index">The position in the collection.</param>
        ''' <returns>Returns the domain registration object.</returns>
        Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As DomainRegistration
            Get
                Return MyBase.Item(Index)
            End Get
        End Property

#End Region

#Region " Methods "


#Region "Get Methods"


#Region "Entry"
        ''' <summary>
        ''' Gets a domain registration entry from the collection. If the object is not found in the collection, it's automatically retrieved from the database.
        ''' </summary>
        ''' <param name="DomainRegistrationId">The domain registration id.</param>
        ''' <param name="AccountId">Id of account</param>
        ''' <returns>Returns the domain registration object.</returns>
        Friend Overloads ReadOnly Property Entry(ByVal DomainRegistrationId As Integer, ByVal AccountId As Integer) As DomainRegistration
            Get
                Dim _DomainRegistration As DomainRegistration = Nothing
                Try
                    ' The lookup is keyed by the id's string form, so id 42 matches key "42". A
                    ' hit fills _DomainRegistration and skips the database entirely.
                    If Not Contains(DomainRegistrationId, _DomainRegistration) Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("DomainRegistration '{0}' is not in the collection. Attempting to retrieve the DomainRegistration from the database.", DomainRegistrationId))
                        DomainRegistrationEngine.GetInstance.GetDomainRegistration(DomainRegistrationId, AccountId, _DomainRegistration)
                        ' Only a registration that was actually loaded is added, so later calls
                        ' for the same id are served from memory.
                        If Not _DomainRegistration Is Nothing Then
                            Add(_DomainRegistration)
                        End If
                    End If
                Catch ex As Exception
                    ' Any exception is logged and swallowed rather than rethrown, so callers must
                    ' check the returned value for Nothing.
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("The exception '{0}' occurred while attempting to retrieve the DomainRegistration '{1}' from the collection.", ex.Message, DomainRegistrationId))
                End Try
                ' Returns Nothing when the id is neither in the collection nor loaded from the
                ' database.
                Return _DomainRegistration
            End Get
        End Property
#End Region

#End Region

#Region " Domain Registration "

#Region " Create "
        ''' <summary>
        ''' Manual instance for the domain registration
        ''' </summary>
        ''' <param name="DomainRegistrationId">Domain Registration id.</param>
        ''' <param name="AccountID">Account ID.</param>
        ''' <param name="DomainRegistrationExtId">Domain registration ext_ id.</param>
        ''' <param name="IsAutoRenewed">Boolean that indicates if the domain registration is automatic renewed.</param>
        ''' <param name="Status">Domain registration status.</param>
        ''' <param name="DomainRegistrationExtPeriodId">Domain registration ext_ period id.</param>
        ''' <param name="DomainRenewalExtPeriodId">Domain renew ext_ period id.</param>
        ''' <param name="DomainName">Domain name.</param>
        ''' <param name="RegistrationDate">Domain registration date.</param>
        ''' <param name="ExpiryDate">Domain registration expiry date.</param>
        ''' <param name="IsPropertiesUpdated">Boolean that indicates if the properties are updated.</param>
        ''' <param name="Extension">Domain extension.</param>
        ''' <param name="ExtraInfo">Extra info.</param>
        ''' <param name="ChildAccountId">Id of child account</param>
        ''' <param name="DomainRegistrationRef">The domain registration object by reference.</param>
        ''' <returns>Returns the result object.</returns>
        Public Function Create(ByVal DomainRegistrationId As Integer, ByVal AccountID As Integer, ByVal DomainRegistrationExtId As Integer, ByVal Status As DomainRegistrationStatusEnum, ByVal IsAutoRenewed As Boolean, ByVal DomainRegistrationExtPeriodId As Integer, ByVal DomainRenewalExtPeriodId As Integer, ByVal DomainName As String, ByVal RegistrationDate As Long, ByVal ExpiryDate As Long, ByVal IsPropertiesUpdated As Boolean, ByVal Extension As String, ByVal ChildAccountId As Integer, ByVal ExtraInfo As String, ByRef DomainRegistrationRef As DomainRegistration) As Result

            Dim _Result As Result = DomainRegistrationEngine.GetInstance.Create(DomainRegistrationId, AccountID, DomainRegistrationExtId, Status, IsAutoRenewed, DomainRegistrationExtPeriodId, DomainRenewalExtPeriodId, DomainName, RegistrationDate, ExpiryDate, IsPropertiesUpdated, Extension, ChildAccountId, "", ExtraInfo, DomainRegistrationRef)
            ' The collection grows only when the engine reports Ok. On any other status, the
            ' engine's result is returned as is and nothing is added.
            If _Result.Status = ResponseStatus.Ok Then
                Add(DomainRegistrationRef)
            End If
            Return _Result
        End Function

#End Region

#Region " Delete "

        ''' <summary>
        ''' Deletes a registration held in this collection and returns the result of the
        ''' registration's own Delete.
        ''' </summary>
        Public Function Delete(ByVal DomainRegistrationId As Integer) As Result
            Dim _Result As Result = Nothing
            Dim _DomainRegistration As DomainRegistration = Nothing
            ' Only registrations already in memory can be deleted. Unlike Entry, a miss does not
            ' fall back to the database.
            If Contains(DomainRegistrationId, _DomainRegistration) Then
                _Result = _DomainRegistration.Delete()
            Else
                ' A miss is reported as a ValidatorError result instead of an exception.
                _Result = New Result()
                _Result.Status = ResponseStatus.ValidatorError
            End If
            Return _Result
        End Function

#End Region

#Region " Contains "

        ''' <summary>
        ''' Converts the id to its string key, which is the form every id lookup in this class uses.
        ''' </summary>
        Public Overloads Function Contains(ByVal DomainRegistrationId As Integer, ByRef DomainRegistrationRef As DomainRegistration) As Boolean
            Return Contains(DomainRegistrationId.ToString(), DomainRegistrationRef)
        End Function

        Public Overloads Function Contains(ByRef DomainRegistrationRef As DomainRegistration) As Boolean
            ' Checks by the registration's own Key, so passing Nothing raises a
            ' NullReferenceException before any lookup.
            Return Contains(DomainRegistrationRef.Key)
        End Function
        ''' <summary>
        ''' Verify if the collection object contains the current object.
        ''' </summary>
        ''' <param name="DomainRegistrationId">the id of domain registration</param> 
        ''' <returns>a boolean that indicate whether the collection object contains the current object.</returns>
        Friend Overloads Function Contains(ByVal DomainRegistrationId As Integer) As Boolean
            ' Uses the same string-key lookup as the overload above but does not return the found
            ' registration.
            Return Contains(DomainRegistrationId.ToString())
        End Function

#End Region


#End Region

#End Region

    End Class

#End Region

End Namespace
