' Holds one configurable field of a form-based payment gateway: its name, label, type, validation
' pattern, numeric bounds, default, required flag and display order. Every setter changes its
' field and sets the inherited IsDirty flag only when the new value differs and the current login
' has "UpdatePaymentGatewayProperty"; otherwise the assignment is dropped without any error. Xml
' renders the current values as a single "object" element. Save and Delete first run the base
' class's own step and reuse its Result. When that Result succeeds, they check permission, call
' FormBasedPaymentGatewayPropertyEngine and write the outcome into that same Result.
#Region " Imports "

Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports System.Globalization
Imports System.Xml

#End Region

Namespace Billing
  Public Class FormBasedPaymentGatewayProperty
    Inherits HelmDataObject

#Region " Enumerations "
    ''' <summary>
    ''' Stored as a Byte, and the constructor or the PropertyType setter supplies the value.
    ''' </summary>
    Public Enum enumGatewayPropertyType As Byte
      System = &H1
      UserDefined = &H2
    End Enum
#End Region

#Region " Private Constants "
    Private Const CLASS_NAME As String = "FormBasedPaymentGatewayProperty"
#End Region

#Region " Private members "
    Private _formBasedPaymentGatewayId As Int32
    Private _propertyName As String
    Private _friendlyName As String
    Private _propertyType As enumGatewayPropertyType
    Private _dataType As String
    Private _regularExpression As String
    Private _minimumValue As Int32
    Private _maximumValue As Int32
    Private _defaultValue As String
    Private _required As Boolean
    Private _displayOrder As Int32
    ''' <summary>
    ''' Set once from the constructor's PropertyName and never changed afterwards, so after a rename
    ''' it still holds the loaded name while Key and PropertyName hold the new one.
    ''' </summary>
    Private _originalPropertyName As String
#End Region

#Region " Constructor "
    ''' <summary>
    ''' Assigns the fields directly rather than through the setters, so no permission check runs and
    ''' IsDirty is not set by this constructor.
    ''' </summary>
    Public Sub New(FormBasedPaymentGatewayId As Int32, PropertyName As String, FriendlyName As String, PropertyType As enumGatewayPropertyType, DataType As String, RegularExpression As String, MinimumValue As Int32, MaximumValue As Int32, DefaultValue As String, Required As Boolean, DisplayOrder As Int32, CreationDate As DateTime, LastModifiedDate As DateTime)
      MyBase.New(CreationDate, LastModifiedDate)
      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
      _formBasedPaymentGatewayId = FormBasedPaymentGatewayId
      _propertyName = PropertyName
      _friendlyName = FriendlyName
      _propertyType = PropertyType
      _dataType = DataType
      _regularExpression = RegularExpression
      _minimumValue = MinimumValue
      _maximumValue = MaximumValue
      _defaultValue = DefaultValue
      _required = Required
      _displayOrder = DisplayOrder
      _originalPropertyName = PropertyName
    End Sub
#End Region

#Region " Public Properties "
    Public ReadOnly Property FormBasedPaymentGatewayId As Int32
      Get
        Return _formBasedPaymentGatewayId
      End Get
    End Property

    Public Property PropertyName As String
      Get
        Return _propertyName
      End Get
      Set(value As String)
        ' The comparison is case-sensitive, so changing "Name" to "name" counts as a change.
        ' Because of AndAlso, the permission is checked only when the value really differs. The
        ' other setters below follow the same pattern.
        If String.Compare(value, _propertyName, False, CultureInfo.InvariantCulture) <> 0 AndAlso
           PermissionEngine.GetInstance().CheckPermission("UpdatePaymentGatewayProperty") = True Then
          _propertyName = value
          IsDirty = True
        End If
      End Set
    End Property

    Public Property FriendlyName As String
      Get
        Return _friendlyName
      End Get
      Set(value As String)
        If String.Compare(value, _friendlyName, False, CultureInfo.InvariantCulture) <> 0 AndAlso
           PermissionEngine.GetInstance().CheckPermission("UpdatePaymentGatewayProperty") = True Then
          _friendlyName = value
          IsDirty = True
        End If
      End Set
    End Property

    Public Property PropertyType As enumGatewayPropertyType
      Get
        Return _propertyType
      End Get
      Set(value As enumGatewayPropertyType)
        If value <> _propertyType AndAlso
           PermissionEngine.GetInstance().CheckPermission("UpdatePaymentGatewayProperty") = True Then
          _propertyType = value
          IsDirty = True
        End If
      End Set
    End Property

    Public Property DataType As String
      Get
        Return _dataType
      End Get
      Set(value As String)
        If String.Compare(value, _dataType, False, CultureInfo.InvariantCulture) <> 0 AndAlso
           PermissionEngine.GetInstance().CheckPermission("UpdatePaymentGatewayProperty") = True Then
          _dataType = value
          IsDirty = True
        End If
      End Set
    End Property

    Public Property RegularExpression As String
      Get
        Return _regularExpression
      End Get
      Set(value As String)
        If String.Compare(value, _regularExpression, False, CultureInfo.InvariantCulture) <> 0 AndAlso
           PermissionEngine.GetInstance().CheckPermission("UpdatePaymentGatewayProperty") = True Then
          _regularExpression = value
          IsDirty = True
        End If
      End Set
    End Property

    Public Property MinimumValue As Int32
      Get
        Return _minimumValue
      End Get
      Set(value As Int32)
        If value <> _minimumValue AndAlso
           PermissionEngine.GetInstance().CheckPermission("UpdatePaymentGatewayProperty") = True Then
          _minimumValue = value
          IsDirty = True
        End If
      End Set
    End Property

    Public Property MaximumValue As Int32
      Get
        Return _maximumValue
      End Get
      Set(value As Int32)
        If value <> _maximumValue AndAlso
           PermissionEngine.GetInstance().CheckPermission("UpdatePaymentGatewayProperty") = True Then
          _maximumValue = value
          IsDirty = True
        End If
      End Set
    End Property

    Public Property DefaultValue As String
      Get
        ' The stored text is returned unchanged unless DataType marks a boolean, in which case the
        ' value is normalised to Boolean.TrueString or Boolean.FalseString.
        Dim _result As String = _defaultValue

        ' DataType is matched case-insensitively here, so "Boolean", "EBOOLEAN" and "eboolean" all
        ' qualify.
        If String.Compare(DataType, "boolean", True, CultureInfo.InvariantCulture) = 0 OrElse
           String.Compare(DataType, "eboolean", True, CultureInfo.InvariantCulture) = 0 Then

          If _defaultValue.Length > 0 Then
            ' Only the first character counts: "yes", "y" and "true" give "True", while "no", "1"
            ' and "x" give "False". An empty value skips this and stays empty.
            Select Case _defaultValue.Substring(0, 1).ToUpper(CultureInfo.InvariantCulture)
              Case "Y", "T"
                _result = Boolean.TrueString
              Case Else
                _result = Boolean.FalseString
            End Select
          End If
        End If

        Return _result
      End Get
      Set(value As String)
        ' The setter compares against the raw stored text, not the normalised getter value, so
        ' changing "yes" to "Y" still counts as a change.
        If String.Compare(value, _defaultValue, False, CultureInfo.InvariantCulture) <> 0 AndAlso
           PermissionEngine.GetInstance().CheckPermission("UpdatePaymentGatewayProperty") = True Then
          _defaultValue = value
          IsDirty = True
        End If
      End Set
    End Property

    Public Property IsRequired As Boolean
      Get
        Return _required
      End Get
      Set(value As Boolean)
        If value <> _required AndAlso
           PermissionEngine.GetInstance().CheckPermission("UpdatePaymentGatewayProperty") = True Then
          _required = value
          IsDirty = True
        End If
      End Set
    End Property

    Public Property DisplayOrder As Int32
      Get
        Return _displayOrder
      End Get
      Set(value As Int32)
        If value <> _displayOrder AndAlso
           PermissionEngine.GetInstance().CheckPermission("UpdatePaymentGatewayProperty") = True Then
          _displayOrder = value
          IsDirty = True
        End If
      End Set
    End Property

    Public ReadOnly Property OriginalPropertyName As String
      Get
        Return _originalPropertyName
      End Get
    End Property

    ''' <summary>
    ''' Key follows the current PropertyName, so renaming an object also changes the key the list
    ''' uses to find it.
    ''' </summary>
    Public Overrides ReadOnly Property Key As String
      Get
        Return _propertyName
      End Get
    End Property

    ''' <summary>
    ''' Builds a new document on each call and does not cache it. Value comes from the DefaultValue
    ''' getter, so a boolean default stored as "yes" is written as "True".
    ''' </summary>
    Public ReadOnly Property Xml As XmlDocument
      Get
        Dim _objectXml As New XmlDocument
        Dim _objectNode As XmlNode = _objectXml.CreateElement("object")
        Dim _nodeValue As Int32

        _objectNode.Attributes.Append(_objectXml.CreateAttribute("Id")).InnerText = PropertyName
        _objectNode.Attributes.Append(_objectXml.CreateAttribute("FriendlyName")).InnerText = FriendlyName
        _objectNode.Attributes.Append(_objectXml.CreateAttribute("IsRequired")).InnerText = IsRequired.ToString()

        ' This match is exact and case-sensitive, unlike the boolean check in DefaultValue. Any
        ' other type has its first character removed, so "eboolean" becomes "boolean".
        If DataType = "ECONSTANT" Then
          _objectNode.Attributes.Append(_objectXml.CreateAttribute("DataType")).InnerText = "String"
        Else
          _objectNode.Attributes.Append(_objectXml.CreateAttribute("DataType")).InnerText = DataType.Substring(1)
        End If

        ' The attribute is left out only when the pattern is Nothing, so an empty pattern still
        ' writes Regex="".
        If (RegularExpression Is Nothing) = False Then
          _objectNode.Attributes.Append(_objectXml.CreateAttribute("Regex")).InnerText = RegularExpression.ToString()
        End If

        _nodeValue = MinimumValue
        _objectNode.Attributes.Append(_objectXml.CreateAttribute("MinVal")).InnerText = _nodeValue.ToString()

        _nodeValue = MaximumValue
        _objectNode.Attributes.Append(_objectXml.CreateAttribute("MaxVal")).InnerText = _nodeValue.ToString()

        _objectNode.Attributes.Append(_objectXml.CreateAttribute("Value")).InnerText = DefaultValue

        ' The element becomes the document's root only after all its attributes have been added.
        _objectXml.AppendChild(_objectNode)

        Return _objectXml
      End Get
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Returns the base Save Result as it is when that Result does not succeed. Otherwise the same
    ''' Result object is overwritten with the outcome of the permission check and the engine call.
    ''' </summary>
    Public Overrides Function Save() As Result
      Dim o_result As Result = Nothing
      Dim o_entryResult As Result = Nothing

      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Attempting to save the FormBasedPaymentGatewayProperty '{0}' for FormBasedGatewayId '{1}'.", _propertyName, _formBasedPaymentGatewayId))
      o_result = MyBase.Save

      If o_result.Status = ResponseStatus.Success Then
        If PermissionEngine.GetInstance().CheckPermission("UpdatePaymentGatewayProperty") Then
          ' IsNew lets an object that was never stored be saved even when no field has changed
          ' since construction.
          If IsDirty OrElse IsNew Then
            Try
              ' The timestamp is set before the engine call so that the engine stores it. It stays
              ' updated in memory even if the save then fails.
              LastModifiedDateUTC = DateTime.UtcNow

              o_entryResult = FormBasedPaymentGatewayPropertyEngine.GetInstance().Save(Me)

              If o_entryResult.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Successfully saved FormBasedPaymentGatewayProperty '{0}'.", _propertyName))
                ' Within this identifier, 2 marks a completed save, 3 marks that nothing needed
                ' saving and 1 marks a failure.
                o_result.SetResponse(ResponseStatus.Success, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewayPropertySuccess", String.Format("PropertyName={0}", _propertyName))
              Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Failed to save FormBasedPaymentGatewayProperty '{0}'.", _propertyName))
                o_result.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewayPropertyError", String.Format("PropertyName={0}", _propertyName))
                ' The engine's own Result is attached as a child so the caller can see the
                ' underlying reason for the failure.
                o_result.AppendChild(o_entryResult)
              End If
            Catch ex As Exception
              ' The exception is not rethrown. Its message is logged, and its stack trace goes
              ' into AdvancedErrors on a Failure Result.
              Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The exception {0} occurred while attempting to save the FormBasedPaymentGatewayProperty.", ex.Message))
              o_result.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
              o_result.AdvancedErrors = String.Format("The following exception occurred while attempting to save the FormBasedPaymentGatewayProperty: {0}.", ex.StackTrace)
            End Try
          Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("No data has changed for FormBasedPaymentGatewayProperty '{0}'. A save is not required.", _propertyName))
            o_result.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
          End If
        Else
          ' A denied permission uses a different identifier and the "SecurityError" key, so
          ' callers can tell it apart from a storage failure.
          Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Form Based Payment Gateway Property.", SystemSetting.CurrentLogin.AccountId))
          o_result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If
      End If

      Return o_result
    End Function

    ''' <summary>
    ''' Follows the same order as Save but checks "DeletePaymentGatewayProperty" and has no dirty
    ''' check, so every permitted call reaches the engine. Success here uses code 1.
    ''' </summary>
    Public Overrides Function Delete() As Result
      Dim o_result As Result = Nothing
      Dim o_deleteResult As Result = Nothing

      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to Delete the FormBasedPaymentGatewayProperty '{0}' for FormBasedGatewayId '{1}'.", _propertyName, _formBasedPaymentGatewayId))
      o_result = MyBase.Delete

      If o_result.Status = ResponseStatus.Success Then
        If PermissionEngine.GetInstance.CheckPermission("DeletePaymentGatewayProperty") = True Then
          Try
            o_deleteResult = FormBasedPaymentGatewayPropertyEngine.GetInstance.Delete(Me)

            If o_deleteResult.Status = ResponseStatus.Success Then
              Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Successfully deleted FormBasedPaymentGatewayProperty '{0}'.", _propertyName))
              o_result.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewayPropertySuccess", String.Format("PropertyName={0}", _propertyName))
            Else
              Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to delete FormBasedPaymentGatewayProperty '{0}'.", _propertyName))
              o_result.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewayPropertyError", String.Format("PropertyName={0}", _propertyName))
              o_result.AppendChild(o_deleteResult)
            End If
          Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The exception {0} occurred while attempting to delete the FormBasedPaymentGatewayProperty.", ex.Message))
            o_result.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
            o_result.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the FormBasedPaymentGatewayProperty: {0}.", ex.StackTrace)
          End Try
        Else
          Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Form Based Payment Gateway Property.", SystemSetting.CurrentLogin.AccountId))
          o_result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If
      End If

      Return o_result
    End Function
#End Region

  End Class
End Namespace
