' Builds domain-level service extension objects, either by creating and saving a new one from a
' server-level service extension or by converting records fetched through
' OnlineServiceServiceExtensionEngine. Each method is Shared, returns a Result, and hands its
' objects back through ByRef parameters, so callers must check the Result status before using
' them. Create stamps both dates from one UTC reading and turns any exception into a FatalError
' Result. The two retrieval methods skip records whose type code is not SERVICE_EXTENSION, so a
' Success status does not promise that anything was returned.
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

Friend NotInheritable Class DomainServiceExtensionEngine

#Region " Private Member Declarations (Constants) "

''' <summary>
''' Passed as the class label in every log entry written by this class.
''' </summary>
Private Const CLASS_NAME As String = "DomainServiceExtensionEngine"

#End Region

#Region " Class Constructor "

#Region " Shared "

    ''' <summary>
    ''' Initializes a new instance of the <see cref="T:DomainServiceExtensionEngine" /> class.
    ''' </summary>
    Shared Sub New()
        ' A Shared constructor runs once for the type before its first use, so this entry is
        ' logged once, not on every call.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
    End Sub

#End Region

#End Region

#Region " Internal Methods "

    ''' <summary>
    ''' Creates a Domain Service Extension.
    ''' </summary>
    ''' <param name="ServiceExtensionRef">The service extension.</param>
    ''' <param name="DomainRef">The domain to create the service extension in.</param>
    ''' <param name="DomainServiceExtensionRef">The object to use for the service extension that gets created.</param>
    ''' <returns type="SOLTAVIK.Helm.Response.Result">A response object that stores information about the success or failure of the action.</returns>
    Friend Shared Function Create(ByRef ServiceExtensionRef As ServiceExtension, ByRef DomainRef As Domain, ByRef DomainServiceExtensionRef As DomainServiceExtension) As SOLTAVIK.Helm.Response.Result

        Dim response As SOLTAVIK.Helm.Response.Result = Nothing
        ' One reading is used for both the creation and the last-modified dates, so a new record
        ' starts with identical timestamps.
        Dim now As Date = Date.UtcNow

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", "Attempting to create a Domain Service Extension.")

        ' Construction and save both sit inside the Try, so a Nothing DomainRef,
        ' ServiceExtensionRef or Parent raises a NullReferenceException that is reported as a
        ' FatalError Result.
        Try

            '***************************************************************
            ' Create a Domain Service Extension, using the service extension
            ' passed in as the base.
            '***************************************************************
            DomainServiceExtensionRef = _
                New DomainServiceExtension( _
                    DomainRef.OnlineServiceId, _
                    ServiceExtensionRef.ServiceId, _
                    ServiceExtensionRef.Parent.ServiceId, _
                    ServiceExtensionRef.ServerId, _
                    ServiceExtensionRef.Name, _
                    ServiceExtensionRef.FriendlyName, _
                    ServiceExtensionRef.ProviderGuid, _
                    ServiceExtensionRef.Type.Code, _
                    OnlineServiceTypeId.SERVICE_EXTENSION, _
                    ServiceExtensionRef.Version, _
                    ServiceExtensionRef.IsInstalled, _
                    ServiceExtensionRef.ProviderFriendlyName, _
                    ServiceExtensionRef.IsIpRequired, _
                    now, _
                    now _
                )

            ' Set the object to be saved to the database as new.
            DomainServiceExtensionRef.IsNew = True

            ' Attempt to save the Domain Service Extension to the database.
            response = DomainServiceExtensionRef.Save()

            ' If our request was successful.
            If response.Status = ResponseStatus.Success Then

                ' The success entry reads the ids from the saved object, while the failure entry
                ' below reads them from the inputs.
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", _
                    String.Format("Successfully created Domain Service Extension (Domain Id: {0}, Service Extension Id: {1}).", _
                        DomainServiceExtensionRef.OnlineServiceId, _
                        DomainServiceExtensionRef.ServiceId _
                    ) _
                )

            Else ' If our request was not successful.

                ' On failure DomainServiceExtensionRef still points to the unsaved object, because
                ' it was assigned before Save was called.
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", _
                    String.Format("Failed to create Domain Service (Domain Id: {0}, Service Extension Id: {1}).", _
                        DomainRef.OnlineServiceId, _
                        ServiceExtensionRef.ServiceId _
                    ) _
                )

            End If

        Catch ex As Exception ' An unknown exception occurred -- let us know.

            ' Only the message is logged here; the stack trace goes into AdvancedErrors.
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("The exception {0} occurred while attempting to create a Domain Service Extension.", ex.Message))

            ' Set the response.
            response = New SOLTAVIK.Helm.Response.Result()
            ' The exception is not rethrown, so callers learn of the failure only from this
            ' FatalError status, code 1 and fixed identifier string.
            response.SetResponse(ResponseStatus.FatalError, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            response.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Domain Service Extension: {0}.", ex.StackTrace)

        End Try

        ' Holds either the Result from Save or the FatalError Result built in the Catch block.
        Return response

    End Function

  ''' <summary>
  ''' This method has no Try block, so exceptions from the lower engine reach the caller. If a
  ''' record is found but its type is not SERVICE_EXTENSION, Success is still returned and
  ''' DomainServiceExtensionRef keeps whatever value the caller passed in.
  ''' </summary>
  Friend Shared Function GetExtension(ByVal DomainId As Integer, ByVal ServiceId As Integer, ByVal ServiceExtensionId As Integer, ByRef DomainServiceExtensionRef As DomainServiceExtension) As SOLTAVIK.Helm.Response.Result

        Dim response As Helm.Response.Result = Nothing

     Dim ses As OnlineServiceServiceExtension = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetExtension", "Attempting to retrieve a Domain Service Extension from the database.")

     ' ses is filled through the ByRef argument and is read only when the status is Success.
     response = OnlineServiceServiceExtensionEngine.GetExtension(DomainId, ServiceId, ServiceExtensionId, ses)

        If response.Status = Helm.Response.ResponseStatus.Success Then

        ' Verify the extension type is a service extension
        If ses.OnlineServiceType.Code() = OnlineServiceTypeId.SERVICE_EXTENSION Then

           ' Unlike Create, the provider type code and both dates come from the stored record
           ' rather than from the current time.
           DomainServiceExtensionRef = New DomainServiceExtension( _
              ses.OnlineServiceId, _
              ses.ServiceId, _
              ses.Parent.ServiceId, _
              ses.ServerId, _
              ses.Name, _
              ses.FriendlyName, _
              ses.ProviderGuid, _
              ses.ProviderTypeCode, _
              ses.OnlineServiceType.Code(), _
              ses.Version, _
              ses.IsInstalled, _
              ses.ProviderFriendlyName, _
              ses.IsIpRequired, _
              ses.CreationDateUTC, _
              ses.LastModifiedDateUTC() _
           )

        End If

        End If

        Return response

    End Function

  ''' <summary>
  ''' Items are appended to the caller's collection, which must already exist. It is not cleared
  ''' first, so calling this twice with the same collection adds each match twice. For example,
  ''' three fetched records with one non-extension type add two objects and return Success.
  ''' </summary>
  Friend Shared Function GetExtensions(ByVal DomainId As Integer, ByVal ServiceId As Integer, ByRef DomainServiceExtensionsRef As DomainServiceExtensionCollection) As SOLTAVIK.Helm.Response.Result

        Dim response As Helm.Response.Result = Nothing

        ' Created here so the lower engine has a list to fill.
        Dim sesList As New OnlineServiceServiceExtensionList

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetExtensions", "Attempting to retrieve the Domain Service Extensions from the database.")

        response = OnlineServiceServiceExtensionEngine.GetExtensions(DomainId, ServiceId, sesList)

        If response.Status = Helm.Response.ResponseStatus.Success Then

            For Each ses As OnlineServiceServiceExtension In sesList

                ' Verify the extension type is a service extension
                If ses.OnlineServiceType.Code = OnlineServiceTypeId.SERVICE_EXTENSION Then

                    ' Objects are added in the order the lower engine returned them.
                    DomainServiceExtensionsRef.Add(New DomainServiceExtension( _
                        ses.OnlineServiceId, _
                        ses.ServiceId, _
                        ses.Parent.ServiceId, _
                        ses.ServerId, _
                        ses.Name, _
                        ses.FriendlyName, _
                        ses.ProviderGuid, _
                        ses.ProviderTypeCode, _
                        ses.OnlineServiceType.Code, _
                        ses.Version, _
                        ses.IsInstalled, _
                        ses.ProviderFriendlyName, _
                        ses.IsIpRequired, _
                        ses.CreationDateUTC, _
                        ses.LastModifiedDateUTC _
                    ))

                End If

            Next ' For Each ses As OnlineServiceServiceExtension In sesList

        End If

        ' The status comes unchanged from the lower engine; skipped records do not change it.
        Return response

    End Function

#End Region

End Class
