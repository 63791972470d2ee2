' Caches the properties of one form-based payment gateway in a list keyed by property name. Entry
' loads a missing property from FormBasedPaymentGatewayPropertyEngine on first request and adds it
' to the list. Delete passes a name to that property's own Delete, and the Contains overloads
' delegate to the base list's key lookup.
#Region " Imports "

Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

#End Region

Namespace Billing

  Public Class FormBasedPaymentGatewayPropertyCollection
    Inherits HelmObjectList(Of FormBasedPaymentGatewayProperty)

#Region " Private Constants "
    Private Const CLASS_NAME As String = "FormBasedPaymentGatewayPropertyCollection"
#End Region

#Region " Private Members "
    Private _formBasedPaymentGatewayId As Int32
#End Region

#Region " Constructor "
    Friend Sub New(FormBasedPaymentGatewayId As Int32)
      _formBasedPaymentGatewayId = FormBasedPaymentGatewayId
      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
    End Sub
#End Region

#Region " Public Properties "

    Public Default ReadOnly Property Item(Index As Int32) As FormBasedPaymentGatewayProperty
      Get
        Return MyBase.Item(Index)
      End Get
    End Property

#End Region

#Region " Friend Methods "

    ''' <summary>
    ''' The list is searched only by PropertyName, and the FormBasedPaymentGatewayId argument is
    ''' used only for the engine query. If the engine finds nothing, Nothing is returned and nothing
    ''' is added. Exceptions are logged and not rethrown.
    ''' </summary>
    Friend ReadOnly Property Entry(FormBasedPaymentGatewayId As Int32, PropertyName As String) As FormBasedPaymentGatewayProperty
      Get
        Dim o_FormBasedPaymentGatewayProperty As FormBasedPaymentGatewayProperty = Nothing

        Try
          If Contains(PropertyName, o_FormBasedPaymentGatewayProperty) = False Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("FormBasedPaymentGatewayProperty '{0}' is not in the collection. Attempting to retrieve the FormBasedPaymentGatewayProperty from the database.", FormBasedPaymentGatewayId))
            FormBasedPaymentGatewayPropertyEngine.GetInstance().GetFormBasedPaymentGatewayProperty(FormBasedPaymentGatewayId, PropertyName, o_FormBasedPaymentGatewayProperty)

            If (o_FormBasedPaymentGatewayProperty Is Nothing) = False Then
              Add(o_FormBasedPaymentGatewayProperty)
            End If
          End If
        Catch ex As Exception
          Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("The exception '{0}' occurred while attempting to retrieve the FormBasedPaymentGatewayProperty '{1}' from the collection.", ex.Message, FormBasedPaymentGatewayId))
        End Try

        Return o_FormBasedPaymentGatewayProperty
      End Get
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Acts only on properties already in the list. An unknown name returns a new Result with
    ''' Failure status and no message, and the engine is not consulted.
    ''' </summary>
    Public Function Delete(PropertyName As String) As Result
      Dim o_FormBasedPaymentGatewayProperty As FormBasedPaymentGatewayProperty
      Dim o_Result As Result = Nothing

      o_FormBasedPaymentGatewayProperty = Nothing

      If Contains(PropertyName, o_FormBasedPaymentGatewayProperty) = True Then
        o_Result = o_FormBasedPaymentGatewayProperty.Delete()
      Else
        o_Result = New Result()
        o_Result.Status = ResponseStatus.Failure
      End If

      Return o_Result
    End Function

#End Region

#Region " Friend Methods "

    Public Shadows Function Contains(ByVal PropertyName As String, ByRef FormBasedPaymentGatewayPropertyRef As FormBasedPaymentGatewayProperty) As Boolean
      Return MyBase.Contains(PropertyName, FormBasedPaymentGatewayPropertyRef)

    End Function

    ''' <summary>
    ''' Matches by the object's current Key, which is its current name, so a renamed object is
    ''' looked up under its new name.
    ''' </summary>
    Public Shadows Function Contains(ByRef FormBasedPaymentGatewayPropertyRef As FormBasedPaymentGatewayProperty) As Boolean
      Return MyBase.Contains(FormBasedPaymentGatewayPropertyRef.Key)
    End Function

    ''' <summary>
    ''' Looks up the number's decimal text as a key, so 7 matches only an entry whose Key is "7".
    ''' </summary>
    Friend Shadows Function Contains(FormBasedPaymentGatewayPropertyId As Int32) As Boolean
      Return MyBase.Contains(FormBasedPaymentGatewayPropertyId.ToString)
    End Function

#End Region

  End Class

End Namespace
