' Typed list of DirectPaymentGatewayTemplate objects built on HelmObjectList. It adds a typed
' indexer, a GUID lookup and Contains overloads, each delegating to the base list's string-keyed
' members.
Imports SOLTAVIK.Helm.Diagnostics

Namespace Billing
Public Class DirectPaymentGatewayTemplateCollection 
  Inherits SOLTAVIK.Base.HelmObjectList(Of DirectPaymentGatewayTemplate)

#Region "Private Constants"
  Private Const CLASS_NAME As String = "DirectPaymentGatewayTemplateCollection"
#End Region

#Region "Construction"
  Public Sub New()
    MyBase.New()
    Log.Debug(LOG_HEADER_NAME, CLASS_NAME, _
             "Constructor", _
             "Creating a new object instance.")
  End Sub

#End Region

#Region "Public Properties"

  Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) As DirectPaymentGatewayTemplate
    Get
      Return MyBase.Item(Index)
    End Get
  End Property

  Public Shadows ReadOnly Property Entry(ByVal TemplateGuid As String) As DirectPaymentGatewayTemplate
    Get
      Return MyBase.Entry(TemplateGuid)
    End Get
  End Property
#End Region


#Region "Public Methods"
  ''' <summary>
  ''' Delegates to the base overload that also takes DirectPaymentGatewayRef by reference.
  ''' </summary>
  Public Overloads Function Contains(ByVal DirectPaymentGatewayTemplateGuid As String, ByRef DirectPaymentGatewayRef As DirectPaymentGatewayTemplate) As Boolean
    Return MyBase.Contains(DirectPaymentGatewayTemplateGuid, DirectPaymentGatewayRef)
  End Function

  Public Overloads Function Contains(ByRef DirectPaymentGatewayRef As DirectPaymentGatewayTemplate) As Boolean
    ' Looks up by the template's Key, its uppercased GUID, rather than by the object reference
    ' itself.
    Return MyBase.Contains(DirectPaymentGatewayRef.Key)
  End Function

  Friend Overloads Function Contains(ByVal DirectPaymentGatewayId As Integer) As Boolean
    ' Converts the id to its decimal string, so 42 is looked up as the key "42".
    Return MyBase.Contains(DirectPaymentGatewayId.ToString)
  End Function
#End Region

End Class
End Namespace
