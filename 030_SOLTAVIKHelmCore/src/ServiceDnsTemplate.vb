#Region " Imports "

Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Response

#End Region

''' <summary>
''' Represents an template that defines how a Dns Record is resolved to a Service IP Address.
''' </summary>
Public NotInheritable Class ServiceDnsTemplate
  Inherits Core.Template

#Region " Declarations "

  ''' <summary>
  ''' Name used as the class field in every log entry written by this class. The class links a DNS
  ''' template to one service and can take its record data from that service's IP address.
  ''' </summary>
  Private ClassName As String = "ServiceDnsTemplate"
  ''' <summary>Defines the Parent Service Id that the Dns Template is connected to.</summary>
  Private _serviceId As Integer
  ''' <summary>Defines the Parent Service object that the Dns Template is connected to.</summary>
  Private _service As Service = Nothing
  ''' <summary>Defines if the record data should be dynamic. Dynamic records are mapped to the Service IP Address.</summary>
  Private _isDynamic As Boolean = False

#End Region

#Region " Constructors "

  ''' <summary>
  ''' Constructor used to initialize an instance of the <see cref="Core.ServiceDnsTemplate"/> object.
  ''' </summary>
  ''' <param name="DnsTemplateId">The unique identifier of the <see cref="Core.ServiceDnsTemplate"/> object to initialize.</param>
  ''' <param name="ServiceId">The unique identifier of the parent <see cref="Core.Service"/> object.</param>
  ''' <param name="DnsRecordName">The name of the <see cref="Core.ServiceDnsTemplate"/> DNS Record.</param>
  ''' <param name="DnsRecordData">The data of the <see cref="Core.ServiceDnsTemplate"/> DNS Record.</param>
  ''' <param name="DnsRecordPreference">The preference of the <see cref="Core.ServiceDnsTemplate"/> DNS Record.</param>
  ''' <param name="TemplateType">The DNS Template Type of the specified DNS Template.</param>
  ''' <param name="IsDynamic">Specifies whether the record data is taken from the Parent <see cref="Core.Service"/> IP Address.</param>
  ''' <param name="CreationDate">The date that the <see cref="Core.ServiceDnsTemplate"/> was created.</param>
  ''' <param name="LastModifiedDate">The date that the <see cref="Core.ServiceDnsTemplate"/> was last modified.</param>
  ''' <remarks>
  ''' The Save method MUST be explicity called to persist this information to the database.
  ''' </remarks>
  Friend Sub New(ByVal DnsTemplateId As Integer, ByVal ServiceId As Integer, ByVal IsDynamic As Boolean, ByVal DnsRecordName As String, ByVal DnsRecordData As String, ByVal DnsRecordPreference As Integer, ByVal TemplateType As Enumerators.DnsTemplateTypeEnum, ByVal CreationDate As DateTime, ByVal LastModifiedDate As DateTime)
    MyBase.New(DnsTemplateId, DnsRecordName, DnsRecordData, DnsRecordPreference, TemplateType, CreationDate, LastModifiedDate)
    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    ' These fields are assigned directly rather than through the IsDynamic setter, so loading an
    ' instance needs no permission and does not mark it dirty.
    _serviceId = ServiceId
    _isDynamic = IsDynamic
  End Sub

#End Region

#Region " Properties "

  ''' <summary>
  ''' Gets the Parent Service Id of the <see cref="Core.Service"/> that the <see cref="Core.ServiceDnsTemplate"/> is connected to.
  ''' </summary>
  Public ReadOnly Property ServiceId As Integer
    Get
      Return _serviceId
    End Get
  End Property

  ''' <summary>
  ''' Gets or Sets a value that specifies whether this is a dynamic record or not (i.e. takes its data directly from the Parent <see cref="Core.Service"/>).
  ''' </summary>
  ''' <value>Type: <see cref="Boolean"/>. Returns True if this is a dynamic <see cref="Core.ServiceDnsTemplate"/> record, False if this is a static <see cref="Core.ServiceDnsTemplate"/> record.</value>
  Public Property IsDynamic() As Boolean
    Get
      Return _isDynamic
    End Get
    Set(ByVal Value As Boolean)
      ' The assignment is ignored without any error when the value is unchanged or the login
      ' lacks "UpdatePlanTemplate". IsDirty is set only when the value really changes.
      If Value <> _isDynamic AndAlso PermissionEngine.GetInstance.CheckPermission("UpdatePlanTemplate") Then
        _isDynamic = Value
        IsDirty = True
      End If
    End Set
  End Property

  ''' <summary>
  ''' Gets the Parent <see cref="Core.Service"/> that the <see cref="Core.ServiceDnsTemplate"/> is connected to.
  ''' </summary>
  ''' <value>Type: <see cref="Core.Service"/>. Returns a <see cref="Core.Service"/> object.</value>
  Public ReadOnly Property ParentService() As Service
    Get
      ' The parent service is loaded on first access and cached. If the lookup leaves _service
      ' as Nothing, the next access tries again.
      If _service Is Nothing Then
        ServiceEngine.GetService(_serviceId, False, _service)
      End If
      Return _service
    End Get
  End Property

  ''' <summary>
  ''' Gets or Sets the Data of the <see cref="Core.ServiceDnsTemplate"/> DNS Record.
  ''' </summary>
  ''' <value>Type: <see cref="String"/>. Returns the Data of the DNS Record.</value>
  Public Overrides Property DnsRecordData() As String
    Get
      ' Both branches below overwrite this initial value.
      Dim value As String = "!$%NULL%$!"
      ' A dynamic record reads the parent service's "IPAddress" property on every access, so its
      ' data follows IP changes without re-saving the template. The stored base data is ignored
      ' while the flag is set and the parent service is found.
      If IsDynamic AndAlso Me.ParentService IsNot Nothing Then
        value = Me.ParentService.GetProperty("IPAddress").Value
      Else
        value = MyBase.DnsRecordData
      End If
      Return value
    End Get
    Set(ByVal Value As String)
      ' Assigning data makes the record static through the IsDynamic setter, so the flag is
      ' cleared only when the login holds "UpdatePlanTemplate". Without it the record stays
      ' dynamic and reads still return the service IP address.
      MyBase.DnsRecordData = Value
      IsDynamic = False
    End Set
  End Property

#End Region

#Region " Methods "

  ''' <summary>
  ''' Saves the current instance of a <see cref="Core.ServiceDnsTemplate"/> based on the IsDirty and IsNew instance 
  ''' properties to the database.
  ''' </summary>
  ''' <returns>A <see cref="Result"/> object containing the <see cref="Result.Value"/> and <see cref="Result.Status"/> information that identifies the status of the operation.</returns>
  ''' <remarks>
  ''' As a best practice always check the <see cref="Result.IsSet"/> property of the <see cref="Result.Value"/> property contained within the value returned 
  ''' from this method.
  ''' </remarks>
  Public Overrides Function Save() As Result

    ' The base Save result is reused as this method's return value. If the base save fails, that
    ' result is returned unchanged.
    Dim result As Result = Nothing
    Dim output As Result = Nothing

    'Log this debug information.
    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Service Dns Template {0}.", Key))

    'First save the core Template object.
    result = MyBase.Save()

    'Save successful, now go on and save the Template object.
    If result.Status = ResponseStatus.Success Then

      'Check for current login permissions.
      If PermissionEngine.GetInstance().CheckPermission("UpdateService") Then

        ' Reached only after the base template saved successfully and the login holds
        ' "UpdateService". An object that is neither new nor changed skips the database call but
        ' still reports success.
        If IsDirty OrElse IsNew Then

          'Save this object.
          Try

            'Update the date the record was last modified.
            LastModifiedDateUTC = DateTime.UtcNow

            'Save this object.
            output = ServiceDnsTemplateEngine.Save(Me)

            'Set the properties based on the results of the save.
            If output.Status = ResponseStatus.Success Then

              'Set the Dns Template Id.
              With Me
                ' The engine result carries the record id. It is copied back after every
                ' successful save, so a new record learns its database id here.
                .p_dnsTemplateId = output.GetInteger
              End With

              'Log this debug information.
              Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Dns Template Id {0} for Service Id {1}.", DnsTemplateId, _serviceId))
              result.SetResponse(ResponseStatus.Success, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DnsTemplateSuccess")

            Else

              'Log this debug information.
              Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Dns Template Id {0} for Service Id {1}.", DnsTemplateId, _serviceId))
              result.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DnsTemplateError")
              ' The engine result is attached as a child so the caller can see why the engine
              ' reported a failure.
              result.AppendChild(output)

            End If

          Catch ex As Exception

            'Log this error information.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Service Dns Template.", ex.Message))
            ' Exceptions stop here. The caller gets only an Error result, with the stack trace
            ' in AdvancedErrors and the message in the log.
            result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            result.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Service Dns Template: {0}.", ex.StackTrace)

          End Try

        Else

          'Log this debug information.
          Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Service Dns Template {0}. A save is not required.", Key))
          result.SetResponse(ResponseStatus.Success, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DnsTemplateSuccess")

        End If

      Else

        'Add to the event log.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Service Dns Template.", SystemSetting.CurrentLogin.AccountId))
        ' A permission failure uses code 1, the same code as an exception, and is told apart
        ' only by the "SecurityError" category.
        result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")

      End If

    End If

    'Return the result.
    Return result

  End Function

  ''' <summary>
  ''' Deletes the <see cref="Core.ServiceDnsTemplate"/> object from the database.
  ''' </summary>
  ''' <returns>A <see cref="Result"/> object containing the <see cref="Result.Value"/> and <see cref="Result.Status"/> information that identifies the status of the operation.</returns>
  ''' <remarks>
  ''' As a best practice always check the <see cref="Result.IsSet"/> property of the <see cref="Result.Value"/> property contained within the value returned 
  ''' from this method.
  ''' </remarks>
  Public Overrides Function Delete() As Result

    Dim result As Result = Nothing
    Dim output As Result = Nothing

    'Log this debug information.
    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Service Dns Template Id {0}.", DnsTemplateId))

    'Delete the core Template object.
    result = MyBase.Delete()

    ' If the base delete fails, its result is returned as is and nothing further runs.
    If result.Status = ResponseStatus.Success Then

      'Check for current login permissions.
      If PermissionEngine.GetInstance().CheckPermission("UpdateService") Then

        'Delete this object.
        Try

          'Delete the Service Dns Template object from the database.
          output = ServiceDnsTemplateEngine.Delete(Me)

          'Set the properties based on the results of the delete.
          If output.Status = ResponseStatus.Success Then

            'Log this debug information.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Service Dns Template Id {0}.", DnsTemplateId))
            result.SetResponse(ResponseStatus.Success, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DnsTemplateSuccess")
            ' IsDeleted is set only after the engine reports a successful delete.
            IsDeleted = True

          Else

            'Log this debug information.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Service Dns Template Id {0}.", DnsTemplateId))
            result.SetResponse(ResponseStatus.Error, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DnsTemplateError")

          End If

        Catch ex As Exception

          'Log this error information.
          Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the Service Dns Template.", ex.Message))
          result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
          result.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Service Dns Template: {0}.", ex.StackTrace)

        End Try

      Else

        'Add to the event log.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Service Dns Template.", SystemSetting.CurrentLogin.AccountId))
        result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")

      End If

    End If

    'Return the result.
    Return result

  End Function

#End Region

End Class
