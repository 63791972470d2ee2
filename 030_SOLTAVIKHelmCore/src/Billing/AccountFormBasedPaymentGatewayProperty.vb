' Holds one named setting of an account's form-based payment gateway, linked to that gateway by
' its integer ID, and persists it through the shared AccountFormBasedPaymentGatewayPropertyEngine
' instance. The Value setter raises the inherited dirty flag on a real change. Save reads that
' flag, together with the inherited IsNew flag, to decide whether to call the engine at all.
' Errors raised during the save are caught and reported through a Result, with the engine's own
' Result nested when it fails. Key builds a case-insensitive cache key from the property name, and
' a shared property lists the type names a setting may take.
#Region " Option Statements "

Option Explicit On
Option Strict On

#End Region

#Region " Imports "

Imports System
Imports SOLTAVIK
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

#End Region

Namespace Billing

    ''' <summary>
    ''' AccountFormBasedPaymentGatewayProperty represents a property defined for a Form Based Payment Gateway.
    ''' </summary>
    Public Class AccountFormBasedPaymentGatewayProperty
        Inherits HelmDataObject

        ''' <summary>
        ''' Passed to every log call so entries can be traced to this class.
        ''' </summary>
        Private Const CLASS_NAME As String = "AccountFormBasedPaymentGatewayProperty"

#Region " Member Variables "

        ''' <summary>
        ''' ID of the owning gateway; only the constructor sets it, and it is exposed read-only.
        ''' </summary>
        Private _AccountFormBasedPaymentGatewayId As Int32
        Private _propertyName As String
        Private _value As String

#End Region

#Region " Constructors "

        Public Sub New(ByVal AccountFormBasedPaymentGatewayId As Int32, _
                ByVal PropertyName As String, _
                ByVal Value As String, _
                ByVal CreationDate As DateTime, _
                ByVal LastModifiedDate As DateTime)

            ' The base object keeps the creation and last-modified dates.
            MyBase.New(CreationDate, LastModifiedDate)

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")

            _AccountFormBasedPaymentGatewayId = AccountFormBasedPaymentGatewayId
            _propertyName = PropertyName
            _value = Value

        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' Gets the internal ID of the Account Form Based Payment Gateway.
        ''' </summary>
        Public ReadOnly Property AccountFormBasedPaymentGatewayPropertyId() As Int32
            Get
                Return _AccountFormBasedPaymentGatewayId
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the name of the gateway property.
        ''' </summary>
        Public Property PropertyName() As String
            Get
                Return _propertyName
            End Get
            Set(ByVal Value As String)
                _propertyName = Value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the value of a property.
        ''' </summary>
        Public Property Value() As String
            Get
                Return _value
            End Get
            Set(ByVal Value As String)
                ' Only a real change marks the object dirty, so assigning the same text to an
                ' existing, clean object leaves a later Save with nothing to do.
                If Value <> _value Then
                    _value = Value
                    IsDirty = True
                End If
            End Set
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' Gets the key of the cache object.
        ''' </summary>
        Public Overrides ReadOnly Property Key() As String
            Get
                ' Upper-casing makes the key case-insensitive, so "merchantId" and "MERCHANTID"
                ' map to the same cache entry; a Nothing name would raise NullReferenceException
                ' here.
                Return _propertyName.ToUpper
            End Get
        End Property

        ''' <summary>
        ''' Save the AccountFormBasedPaymentGatewayProperty
        ''' </summary>
        Public Overrides Function Save() As Result

            ' Create a new result object for the expected output of this function
            Dim result As Result = New Result

            ' Create a new result object for the invoking method's result
            ' (A method we invoke within this method can use the "finalResult" object)
            Dim finalResult As Result = Nothing
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Attempting to save the AccountFormBasedPaymentGatewayProperty '{0}' for AccountFormBasedGatewayId '{1}'.", _propertyName, _AccountFormBasedPaymentGatewayId))

            ' New objects are saved even when unchanged. Existing objects that are not dirty skip
            ' the engine entirely and still report success.
            If (Me.IsDirty OrElse Me.IsNew) Then
                ' The modification timestamp is set before the engine call so that the stored
                ' record carries it.
                Try
                    ' Set the LastModifiedDate property
                    LastModifiedDateUTC = System.DateTime.UtcNow

                    ' Attempt to save the object
                    finalResult = AccountFormBasedPaymentGatewayPropertyEngine.GetInstance.Save(Me)

                    ' If the save was successful...
                    If finalResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Successfully saved AccountFormBasedPaymentGatewayProperty '{0}'.", _propertyName))
                        result.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountFormBasedPaymentGatewayPropertySuccess", String.Format("AccountFormBasedPaymentGatewayPropertyId={0}", _propertyName))
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Failed to save FormBasedPaymentGatewayProperty '{0}'.", _propertyName))
                        result.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountFormBasedPaymentGatewayPropertyError", String.Format("AccountFormBasedPaymentGatewayPropertyId={0}", _propertyName))
                        ' Nesting the engine's Result keeps its detailed failure reasons available
                        ' to the caller.
                        result.AppendChild(finalResult)
                    End If

                Catch e As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The exception {0} occurred while attempting to save the AccountFormBasedPaymentGatewayProperty.", e.Message))
                    ' Any exception becomes a generic failure rather than propagating, and the
                    ' Result returned is the only sign of it.
                    result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    ' The stack trace goes into AdvancedErrors instead of the user-facing message.
                    result.AdvancedErrors = String.Format("The following exception occurred while attempting to save the AccountFormBasedPaymentGatewayProperty: {0}.", e.StackTrace)

                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("No data has changed for AccountFormBasedPaymentGatewayProperty '{0}'. A save is not required.", Me._propertyName))
                result.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountFormBasedPaymentGatewayPropertySuccess", String.Format("AccountFormBasedPaymentGatewayPropertyId={0}", _propertyName))
            End If

            Return result

        End Function

        ''' <summary>
        ''' Returns the default list of property types.
        ''' </summary>
        Public Shared ReadOnly Property AvailablePropertyTypes() As String()
            Get
                ' In Visual Basic the 5 is the upper index, so the array has six slots, 0 through
                ' 5. A fresh array is built on every call, so a caller changing its copy does not
                ' affect other callers.
                Dim types As String() = New String(5) {}

                types(0) = "String"
                types(1) = "Integer"
                types(2) = "Decimal"
                types(3) = "Boolean"
                types(4) = "Password"
                types(5) = "Constant"

                Return types
            End Get
        End Property

#End Region

    End Class

End Namespace
