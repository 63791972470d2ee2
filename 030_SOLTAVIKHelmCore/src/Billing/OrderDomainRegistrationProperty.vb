' Holds one named string value attached to an order domain registration, and saves or deletes it
' through the OrderDomainRegistrationPropertyEngine singleton. The constructor records the
' registration id, the name and the value, and also keeps a copy of the starting name that later
' renames do not change. Save and Delete both hand the whole object to the engine and turn every
' outcome into a Result instead of throwing. A failure reported by the engine comes back as a
' Warning with the engine's own Result attached. An exception comes back as a Warning with the
' stack trace attached.
Imports SOLTAVIK.Helm.Response


Namespace Billing

    ''' <summary>
    '''  Class that contains information about a specific DomainRegistration.
    ''' </summary>
    Public Class OrderDomainRegistrationProperty
        Inherits HelmDataObject

#Region "OrderDomainRegistrationProperty Code"

#Region "Private"

        ''' <summary>
        ''' Passed as the class argument of every log call in this class, so log entries can be
        ''' filtered by type.
        ''' </summary>
        Const CLASS_NAME As String = "OrderDomainRegistrationProperty"


        Private _OrderDomainRegistrationId As Integer
        Private _PropertyName As String
        ''' <summary>
        ''' Assigned only in the constructor, so it keeps the name the object was created or loaded
        ''' with even after PropertyName is changed.
        ''' </summary>
        Private _originalPropertyName As String
        Private _PropertyValue As String

        ''' <summary>
        ''' The dates go to the base class. Both name fields start with the same value, so
        ''' OriginalPropertyName and PropertyName differ only after the setter is used.
        ''' </summary>
        Public Sub New(ByVal OrderDomainRegistrationId As Integer, ByVal PropertyName As String, ByVal PropertyValue As String, ByVal CreationDate As DateTime, ByVal LastModifiedDate As DateTime)
            MyBase.New(CreationDate, LastModifiedDate)
            SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")
            _OrderDomainRegistrationId = OrderDomainRegistrationId
            _PropertyName = PropertyName
            _originalPropertyName = PropertyName
            _PropertyValue = PropertyValue
        End Sub

#End Region

#Region "Public"

        Public ReadOnly Property OrderDomainRegistrationId() As Integer
            Get
                Return Me._OrderDomainRegistrationId
            End Get
        End Property

        ''' <summary>
        ''' The name of the property.
        ''' </summary>
        Public Property PropertyName() As String
            Get
                Return Me._PropertyName
            End Get
            Set(ByVal Value As String)
                Me._PropertyName = Value
            End Set
        End Property

        Public ReadOnly Property OriginalPropertyName() As String
            Get
                Return Me._originalPropertyName
            End Get
        End Property

        ''' <summary>
        ''' The value associated with the Property.
        ''' </summary>
        Public Property PropertyValue() As String
            Get
                Return Me._PropertyValue
            End Get
            Set(ByVal Value As String)
                Me._PropertyValue = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns the current name and not the original one, so renaming the object changes the
        ''' key that the collection's Contains overloads look it up by.
        ''' </summary>
        Public Overrides ReadOnly Property Key() As String
            Get
                Return Me.PropertyName
            End Get
        End Property

#End Region

#Region "Overrides"

        ''' <summary>
        '''  Removes the DomainRegistrationPropertyValue from the database and the cache.
        ''' </summary>
        ''' <returns> The list of error codes associated with the operation. If the operation was
        ''' succesful, then the list will contain a success code. </returns>
        Public Overrides Function Delete() As SOLTAVIK.Helm.Response.Result
            Dim lrReturn As New Result()
            Dim lrResult As Result = Nothing

            SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to Delete the OrderDomainRegistrationProperty '{0}' for OrderDomainRegistration '{1}'.", _PropertyName, _OrderDomainRegistrationId))

            ' Any exception from the engine is caught here and never rethrown, so callers must
            ' check the returned Status rather than rely on an exception.
            Try
                lrResult = OrderDomainRegistrationPropertyEngine.GetInstance().Delete(Me)

                If lrResult.Status = ResponseStatus.Success Then
                    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Successfully deleted OrderDomainRegistrationProperty '{0}'.", _PropertyName))
                    ' The name is passed as a "PropertyName=value" parameter string so the
                    ' response message can show which property was deleted.
                    lrReturn.SetResponse(ResponseStatus.Success, ResponseType.Error, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationPropertySuccess", String.Format("PropertyName={0}", _PropertyName))
                Else
                    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to delete OrderDomainRegistrationProperty '{0}'.", _PropertyName))
                    lrReturn.SetResponse(ResponseStatus.Warning, ResponseType.Error, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationPropertyError", String.Format("PropertyName={0}", _PropertyName))
                    ' The engine's own Result is nested under this one, so the caller keeps the
                    ' underlying error details beneath the generic property error.
                    lrReturn.AppendChild(lrResult)
                End If
            Catch ex As Exception
                SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The exception {0} occurred while attempting to delete the OrderDomainRegistrationProperty.", ex.Message))
                lrReturn.SetResponse(ResponseStatus.Warning, ResponseType.Error, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
                ' The log line above records only the exception message, while the stack trace is
                ' kept on the returned Result for the caller.
                lrReturn.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the OrderDomainRegistrationProperty: {0}.", ex.StackTrace)
            End Try

            Return lrReturn
        End Function

        ''' <summary>
        '''  Saves the OrderDomainRegistrationProperty to the database.
        ''' </summary>
        ''' <returns> The list of error codes associated with the operation. If the operation was
        ''' succesful, then the list will contain a success code. </returns>
        Public Overrides Function Save() As SOLTAVIK.Helm.Response.Result
            Dim lrReturn As New Result()
            Dim lrResult As Result = Nothing

            SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Attempting to save the OrderDomainRegistrationProperty '{0}' for OrderDomainRegistration '{1}'.", _PropertyName, _OrderDomainRegistrationId))

            ' The engine is called only for objects that are new or marked dirty. An unchanged
            ' object skips the engine and gets the Success/Information result below.
            If (IsDirty = True) OrElse (IsNew = True) Then
                Try
                    ' The timestamp is set before the engine call so the saved record carries it.
                    ' If the save then fails, the in-memory object keeps the new timestamp anyway.
                    LastModifiedDateUTC = DateTime.UtcNow

                    lrResult = OrderDomainRegistrationPropertyEngine.GetInstance().Save(Me)

                    If lrResult.Status = ResponseStatus.Success Then
                        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Successfully saved OrderDomainRegistrationProperty '{0}'.", _PropertyName))
                        lrReturn.SetResponse(ResponseStatus.Success, ResponseType.Error, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationPropertySuccess", String.Format("PropertyName={0}", _PropertyName))
                    Else
                        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Failed to save OrderDomainRegistrationProperty '{0}'.", _PropertyName))
                        lrReturn.SetResponse(ResponseStatus.Warning, ResponseType.Error, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationPropertyError", String.Format("PropertyName={0}", _PropertyName))
                        ' The engine's own Result is nested under this one, matching Delete, so
                        ' the caller keeps the underlying failure details.
                        lrReturn.AppendChild(lrResult)
                    End If
                Catch ex As Exception
                    SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The exception {0} occurred while attempting to save the OrderDomainRegistrationProperty.", ex.Message))
                    lrReturn.SetResponse(ResponseStatus.Warning, ResponseType.Error, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
                    lrReturn.AdvancedErrors = String.Format("The following exception occurred while attempting to save the OrderDomainRegistrationProperty: {0}.", ex.StackTrace)
                End Try
            Else
                SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("No data has changed for OrderDomainRegistrationProperty '{0}'. A save is not required.", _PropertyName))
                ' Nothing was saved here, yet the status is still Success, so callers cannot tell
                ' from the status alone whether a write took place.
                lrReturn.SetResponse(ResponseStatus.Success, ResponseType.Information, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
            End If

            Return lrReturn
        End Function

#End Region

#End Region

    End Class

End Namespace
