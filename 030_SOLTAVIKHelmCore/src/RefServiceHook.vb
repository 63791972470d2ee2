Public Class RefServiceHook
	Inherits System.Object

	''' <summary>
	''' This method is called after validating if the calling service is an authorized service to request another service
	''' </summary>
	''' <param name="svc">The requesting service</param>
	''' <param name="id">The service being requested</param>
	''' <returns>The requested service instance</returns>
	Public Shared Function GetService(ByVal svc As OnlineService, ByVal id As Guid) As OnlineServiceService
		' Only a request for this id from a service that does not already hold it is
		' redirected to the messaging service. That service may itself be Nothing.
		Dim testServiceId As Guid = New Guid("62541890-8A7F-47B3-A099-ED7569347718")
		Dim messagingServiceId As Guid = New Guid("EF9200DF-2A17-4956-94D5-3B9911E19217")
		If id = testServiceId AndAlso svc.GetService(id.ToString.ToUpper) Is Nothing Then
			Return svc.GetService(messagingServiceId.ToString.ToUpper)
		End If
		' Any other request yields Nothing.
		Return Nothing
	End Function
End Class
