' Keeps an in-memory list of IP address records and creates new ones, either singly or as a run
' that varies only the last octet, saving each record before it enters the list. Entry looks an
' address up locally and falls back to InternetProtocolAddressEngine, caching what it finds. Add
' validates, saves and then appends. AddRange calls Add once per address and, after a failure,
' uses Entry to find and delete the addresses that call had already saved. Range and the Contains
' overloads only read the list. Add and AddRange report outcomes through a Result built from
' ErrorNamespaceId plus a per-path numeric code, and both refuse work for demonstration logins or
' when the UpdateAccount permission check fails.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

''' <summary>
''' Represents a Collection that contains the InternetProtocolAddress objects.
''' </summary>
Public NotInheritable Class InternetProtocolAddressCollection
	Inherits HelmObjectList(Of InternetProtocolAddress)

	Private Const ClassName As String = "InternetProtocolAddressCollection"
	Private Const AssemblyName As String = "SOLTAVIK.Helm.Core.dll"
	''' <summary>
	''' Every SetResponse call in this class pairs this identifier with a numeric code and a message
	''' key. Add uses codes 1, 4, 5, 6 and 7, and AddRange uses 1, 3, 5, 8, 9, 10 and 11, so the
	''' code and key together tell which path produced a result.
	''' </summary>
	Private Const ErrorNamespaceId As String = "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70"

	''' <summary>
	''' Called when the object is instantiated.
	''' </summary>
	Public Sub New()

		MyBase.New

		Log.Debug(AssemblyName, ClassName, "Constructor", "Creating a new object instance.")

	End Sub

	''' <summary>
	''' Represents a new or existing Internet Protocol Address.
	''' </summary>
	''' <returns>InternetProtocolAddress object.</returns>
	Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) As InternetProtocolAddress

		Get

			' Read-only and shadowing, so code holding this type gets elements by position with no
			' setter. A reference typed as the base list still sees the base member.
			Return MyBase.Item(Index)

		End Get

	End Property

	''' <summary>
	''' Returns an InternetProtocolAddress object.
	''' </summary>
	''' <returns>InternetProtocolAddress object.</returns>
	''' <remarks>If the specified IpAddress does not exist locally, then attempt to retrieve it from the database.</remarks>
	Public ReadOnly Property Entry(ByVal IpAddress As String) As InternetProtocolAddress

		Get

			' Starts as Nothing, so a miss in both the list and the engine returns Nothing.
			Dim InternetProtocolAddress As InternetProtocolAddress = Nothing
			Dim Response As Result = Nothing

			Try

				' On a hit, Contains fills the ByRef variable and the method returns it without
				' touching the engine.
				If Not Me.Contains(IpAddress, InternetProtocolAddress) Then

					Log.Debug( _
							AssemblyName, _
							ClassName, _
							"Entry", _
							String.Format( _
							"Internet Protocol Address {0} is not in the collection. Attempting to retrieve the " & _
							"Internet Protocol Address from the database.", _
							IpAddress))

					' The engine fills the ByRef variable. The object is cached only when the
					' status is Success and the object is non-null, so later calls for the same
					' address hit locally. On any other status nothing is cached, but whatever the
					' engine placed in the variable is still returned.
					Response = InternetProtocolAddressEngine.GetIpAddress(IpAddress, _
																																InternetProtocolAddress)
					If Response.Status = ResponseStatus.Success AndAlso _
							Not InternetProtocolAddress Is Nothing Then

						Me.Add(InternetProtocolAddress)

					End If

				End If

			Catch ex As Exception

				' Exceptions are logged and swallowed, so the caller gets whatever the variable
				' held when the throw happened.
				Log.Error( _
								AssemblyName, _
								ClassName, _
								"Entry", _
								String.Format( _
								"The exception {0} occurred while attempting to retrieve " & _
								"the Internet Protocol Address {1} from the collection.", _
								ex.Message, _
								IpAddress))

			End Try

			Return InternetProtocolAddress

		End Get

	End Property

	''' <summary>
	''' Adds a new Ip Address to the Collection.
	''' </summary>
	Friend Overloads Function Add( _
	ByVal IpAddress As String, _
	ByVal IpMask As String, _
	ByVal NatAddress As String, _
	ByVal DedicatedIp As Boolean, _
	ByVal ServerId As Integer) As Result

		' Each branch below sets this object once, and it is returned on every path.
		Dim Response As New Result
		Dim DatabaseResponse As Result = Nothing
		Dim InternetProtocolAddress As InternetProtocolAddress = Nothing
		Dim DateNow As Date = Date.UtcNow

		Log.Debug( _
			AssemblyName, _
			ClassName, _
			"Add", _
			String.Format( _
			"Attempting add (Ip Address: {0}, Ip Mask: {1}, Dedicated: {2}, Server Id: {3}).", _
			IpAddress, _
			IpMask, _
			DedicatedIp.ToString, _
			ServerId))

		' The demonstration check runs before the permission check, so a demonstration login gets
		' code 5 with the Generic key even when it holds the permission.
		If CoreEngine.GetInstance.IsCurrentLoginDemo Then

			Log.Debug( _
			AssemblyName, _
			ClassName, _
			"Add", _
			"The current Login is for Demonstration only. An IP Address cannot be added.")

			Response.SetResponse( _
						ResponseStatus.Failure, _
						5, _
						ErrorNamespaceId, _
						"Generic")

		ElseIf PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then

			Try

				If IpMask.Length = 0 Then

					Log.Debug( _
					AssemblyName, _
					ClassName, _
					"Add", _
					"No Ip Mask was provided. Using the Ip Address value")

					IpMask = IpAddress

				End If

				' The mask is validated before the address, so when both are bad the result
				' carries code 7, not 6.
				If InternetProtocolAddress.IsValid(IpMask) Then

					If InternetProtocolAddress.IsValid(IpAddress) Then

						If Me.Contains(IpAddress, InternetProtocolAddress) Then

							Log.Debug( _
							AssemblyName, _
							ClassName, _
							"Add", _
							String.Format( _
							"Unable to add Ip Address {0} as this Ip Address already exists.", _
							IpAddress))

							' A duplicate also gets SetString with the address, the same string a
							' success carries, so callers must check Status before using
							' GetString. AddRange does this.
							Response.SetResponse( _
										ResponseStatus.Failure, _
										4, _
										ErrorNamespaceId, _
										"InternetProtocolAddressError", _
										String.Format("ipaddress={0}", IpAddress))
							Response.SetString(IpAddress)

						Else

							' The three string arguments receive the same marker literal, and both
							' date arguments receive the single UTC instant captured on entry.
							InternetProtocolAddress = New InternetProtocolAddress( _
									IpAddress, _
									ServerId, _
									IpMask, _
									NatAddress, _
									"!$%NULL%$!", _
									"!$%NULL%$!", _
									"!$%NULL%$!", _
									DedicatedIp, _
									DateNow, _
									DateNow)

							Log.Debug( _
							AssemblyName, _
							ClassName, _
							"Add", _
							"Preparing to save Ip Address to the database.")

							' The object is flagged as new before its first Save.
							InternetProtocolAddress.IsNew = True

							DatabaseResponse = InternetProtocolAddress.Save

							If DatabaseResponse.Status = ResponseStatus.Success Then

								Log.Debug( _
								AssemblyName, _
								ClassName, _
								"Add", _
								"Successfully saved the Ip Address to the database.")

								Response.SetResponse( _
											ResponseStatus.Success, _
											1, _
											ErrorNamespaceId, _
											"InternetProtocolAddressSuccess", _
											String.Format("ipaddress={0}", IpAddress))
								' GetString carries the stored Ip. AddRange reads it back to find
								' records to delete during rollback.
								Response.SetString(InternetProtocolAddress.Ip)

								' The object is appended only after a successful save, so this
								' method never leaves an unsaved entry in the list.
								Me.Add(InternetProtocolAddress)

							Else

								Log.Debug( _
								AssemblyName, _
								ClassName, _
								"Add", _
								"Failed to save the Ip Address to the database.")

								' A save failure reuses code 5 but with the
								' InternetProtocolAddressError key, which tells it apart from the
								' demonstration refusal.
								Response.SetResponse( _
											ResponseStatus.Failure, _
											5, _
											ErrorNamespaceId, _
											"InternetProtocolAddressError", _
											String.Format("ipaddress={0}", IpAddress))

							End If

						End If

					Else

						Log.Debug( _
							AssemblyName, _
							ClassName, _
							"Add", _
							String.Format( _
							"The Ip Address of {0} is invalid.", _
							IpAddress))

						Response.SetResponse( _
												ResponseStatus.Failure, _
												6, _
												ErrorNamespaceId, _
												"InternetProtocolAddressError", _
												String.Format("ipaddress={0}", IpAddress))

					End If

				Else

					Log.Debug( _
						AssemblyName, _
						ClassName, _
						"Add", _
						String.Format( _
						"The Ip Mask of {0} is invalid.", _
						IpMask))

					Response.SetResponse( _
											ResponseStatus.Failure, _
											7, _
											ErrorNamespaceId, _
											"InternetProtocolAddressError", _
											String.Format("ipaddress={0}", IpAddress))

				End If

			Catch ex As Exception

				Log.Error( _
						AssemblyName, _
						ClassName, _
						"Add", _
						String.Format( _
						"The exception {0} occurred while attempting to add an IP Address.", _
						ex.Message))

				' Any exception, including one from a null mask, becomes code 1 with the Generic
				' key. The message goes only to the log, while the stack trace goes to
				' AdvancedErrors.
				Response.SetResponse( _
						ResponseStatus.Failure, _
						1, _
						ErrorNamespaceId, _
						"Generic")
				Response.AdvancedErrors = String.Format("The following exception occurred " & _
						"attempting to add an IP Address: {0}.", ex.StackTrace)

			End Try

		Else

			Log.Debug( _
					AssemblyName, _
					ClassName, _
					"Add", _
					String.Format( _
					"The Account Id: {0} has insufficient permissions to add an IP Address.", _
					SystemSetting.CurrentLogin.AccountId))

			' Code 1 with the SecurityError key marks a failed permission check.
			Response.SetResponse( _
					ResponseStatus.Failure, _
					1, _
					ErrorNamespaceId, _
					"SecurityError")

		End If

		Return Response

	End Function

	''' <summary>
	''' Adds a range of Ip Address to the Collection.
	''' </summary>
	Friend Function AddRange( _
	ByVal FromIpAddress As String, _
	ByVal ToIpValue As Byte, _
	ByVal IpMask As String, _
	ByVal NatAddress As String, _
	ByVal DedicatedIp As Boolean, _
	ByVal ServerId As Integer) As Result

		' Success decides whether work continues. It starts True and is cleared by a bad mask, a
		' failed add, a failed delete or a failed append of deletion results.
		Dim Response As New Result
		Dim AddResponse As Result = Nothing
		Dim ResultCollection As ResultCollection = Nothing
		Dim Success As Boolean = True

		If CoreEngine.GetInstance.IsCurrentLoginDemo Then

			Log.Debug( _
			AssemblyName, _
			ClassName, _
			"AddRange", _
			"The current Login is for Demonstration only. An IP Address range cannot be added.")

			Response.SetResponse( _
						ResponseStatus.Failure, _
						5, _
						ErrorNamespaceId, _
						"Generic")

		ElseIf PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then

			Try

				' ServerId 0 changes only the log text. The value is still passed unchanged to
				' each Add.
				If ServerId = 0 Then

					Log.Debug( _
							AssemblyName, _
							ClassName, _
							"AddRange", _
							String.Format( _
							"Attempting to add Ip Addresses (From Ip: {0}, To Ip: {1}, Ip " & _
							"Mask: {2}, Is Dedicated: {3}).", _
							FromIpAddress, _
							ToIpValue, _
							IpMask, _
							DedicatedIp.ToString))

				Else

					Log.Debug( _
							AssemblyName, _
							ClassName, _
							"AddRange", _
							String.Format( _
							"Attempting to add Ip Addresses (From Ip: {0}, To Ip: {1}, Ip " & _
							"Mask: {2}, Is Dedicated: {3}) and assign them to Server Id: {4}.", _
							FromIpAddress, _
							ToIpValue, _
							IpMask, _
							DedicatedIp.ToString, _
							ServerId))

				End If

				' An empty mask maps the range onto itself. An invalid mask gives code 8 and skips
				' everything below.
				If IpMask.Length = 0 Then

					IpMask = FromIpAddress

				ElseIf InternetProtocolAddress.IsValid(IpMask) = False Then

					Log.Debug( _
							AssemblyName, _
							ClassName, _
							"AddRange", _
							String.Format( _
							"Unable to add Ip Addresses. The Ip Mask value of {0} is invalid.", _
							IpMask))

					Response.SetResponse( _
								ResponseStatus.Failure, _
								8, _
								ErrorNamespaceId, _
								"InternetProtocolAddressError")

					Success = False

				End If

				If Success Then

					If InternetProtocolAddress.IsValid(FromIpAddress) Then

						' get the current server Ip Address base and value.
						Dim CurrentSplit() As String = FromIpAddress.Split(".".ToCharArray)
						Dim CurrentBase As String = CurrentSplit(0) & "." & _
																				CurrentSplit(1) & "." & _
																				CurrentSplit(2) & "."
						' Byte.Parse throws on a non-numeric part or one outside 0 to 255. That
						' exception is handled by the Catch below.
						Dim CurrentValue As Byte = Byte.Parse(CurrentSplit(3))

						' get the new server Ip Address base and value.
						Dim NewSplit() As String = IpMask.Split(".".ToCharArray)
						Dim NewBase As String = NewSplit(0) & "." & _
																NewSplit(1) & "." & _
																NewSplit(2) & "."
						' The mask's last octet is the starting mask value, and the mask's base is
						' reused for every generated mask.
						Dim NewValue As Byte = Byte.Parse(NewSplit(3))
						Dim CurrentIteration As Integer

						' There are three cases. An end octet above the start adds a range, an
						' equal one does a single Add, and one below gives code 10.
						If ToIpValue > CurrentValue Then

							If CInt(NewValue) + (CInt(ToIpValue) - CInt(CurrentValue)) <= 255 Then

								For CurrentIteration = CurrentValue To ToIpValue

									' Addresses already in the list are skipped silently. They
									' produce no child result and no failure, and rollback never
									' touches them.
									If Me.Contains(CurrentBase & CurrentIteration.ToString) = _
											False Then

										' Each call repeats the demonstration, permission and
										' validation checks of Add for that single address.
										AddResponse = Me.Add( _
												CurrentBase & CurrentIteration.ToString, _
												NewBase & _
												(NewValue + (CurrentIteration - CurrentValue)).ToString, _
												NatAddress, _
												DedicatedIp, _
												ServerId)

										' Every attempted add becomes a child of the response,
										' which is what the rollback walk below iterates.
										Response.AppendChild(AddResponse)

										If AddResponse.Status = ResponseStatus.Failure Then

											Success = False
											' ResetPointers followed by NextChild walks the
											' children from the first, including the one that just
											' failed.
											Response.ResetPointers()
											AddResponse = Response.NextChild
											ResultCollection = New ResultCollection

											While Not AddResponse Is Nothing

												' A failed add stored nothing, so there is nothing to delete. Its
												' result stays in the response to tell why the range failed.
												If AddResponse.Status = ResponseStatus.Failure Then
													AddResponse = Response.NextChild
													Continue While
												End If

												' A successful child's GetString is the Ip set by
												' Add, and Add put that object in the list, so Entry
												' finds it locally. If Entry returned Nothing, the
												' call would throw and the outer Catch would replace
												' the response with code 1.
												Dim DeleteResponse As Result = _
														Me.Entry(AddResponse.GetString()).Delete()
												' Deletion results are gathered separately and
												' appended only after the walk ends.
												ResultCollection.Add(DeleteResponse)
												' remove the local copy of our result.
												Response.RemoveChild(AddResponse)

												If DeleteResponse.Status = ResponseStatus.Success Then

													Log.Debug( _
															AssemblyName, _
															ClassName, _
															"AddRange", _
															String.Format("Succesfully deleted " & _
																	"IP Address {0}.", _
																	AddResponse.GetString()))

													AddResponse = Response.NextChild

												Else

													Success = False

													Log.Debug( _
															AssemblyName, _
															ClassName, _
															"AddRange", _
															String.Format("Failed to delete " & _
																	"IP Address {0}.", _
																	AddResponse.GetString()))

													' A failed delete ends the rollback. Addresses not
													' yet reached stay saved, and their add results stay
													' as children.
													Exit While

												End If

											End While

											' After rollback the children are the failed add's
											' result, any add results the walk did not reach, and
											' the deletion results.
											If Response.AppendChildren(ResultCollection) = False Then

												Log.Debug( _
														AssemblyName, _
														ClassName, _
														"AddRange", _
														"Failed to append results of " & _
														"deletion.")
												Success = False
											End If

										End If

										' The loop stops at the first failure, so later addresses
										' in the range are never attempted.
										If Not Success Then

											Exit For

										End If

									End If

								Next

								If Success Then

									Log.Debug( _
									AssemblyName, _
									ClassName, _
									"AddRange", _
									String.Format( _
									"Succesfully added IP Addresses from {0} to {1}.", _
									FromIpAddress, _
									ToIpValue))

									' Code 3 reports the whole range. The end is given as the raw
									' last-octet value, not a full address.
									Response.SetResponse( _
											ResponseStatus.Success, _
											3, _
											ErrorNamespaceId, _
											"InternetProtocolAddressSuccess", _
											String.Format("startipaddress={0}|" & _
											"endipaddress={1}", _
											FromIpAddress, _
											ToIpValue))

								Else

									Log.Debug( _
											AssemblyName, _
											ClassName, _
											"AddRange", _
											String.Format( _
											"Failed to add IP Addresses from {0} to {1}.", _
											FromIpAddress, _
											ToIpValue))

									' Code 9 is used for any failure in the loop, whether or not
									' every rollback delete succeeded.
									Response.SetResponse( _
											ResponseStatus.Failure, _
											9, _
											ErrorNamespaceId, _
											"InternetProtocolAddressError", _
											String.Format("startipaddress={0}|" & _
											"endipaddress={1}", _
											FromIpAddress, _
											ToIpValue))

								End If

							End If

						ElseIf ToIpValue = CurrentValue Then

							' The response is replaced wholesale by Add's result, so it carries
							' Add's code and key rather than a range code, and the full mask is
							' used as given.
							Response = Me.Add( _
									FromIpAddress, _
									IpMask, _
									NatAddress, _
									DedicatedIp, _
									ServerId)

							If Response.Status = ResponseStatus.Success Then

								Log.Debug( _
								AssemblyName, _
								ClassName, _
								"AddRange", _
								String.Format( _
								"Succesfully added IP Addresses from {0} to {1}.", _
								FromIpAddress, _
								ToIpValue))

							Else

								Log.Debug( _
								AssemblyName, _
								ClassName, _
								"AddRange", _
								String.Format( _
								"Failed to add IP Addresses from {0} to {1}.", _
								FromIpAddress, _
								ToIpValue))

							End If

						Else

							Log.Debug( _
							AssemblyName, _
							ClassName, _
							"AddRange", _
							"Unable to add Ip Addresses. The specified range was invalid.")

							' An end octet below the start octet is rejected with code 10.
							Response.SetResponse( _
												ResponseStatus.Failure, _
												10, _
												ErrorNamespaceId, _
												"InternetProtocolAddressError")

						End If

					Else

						Log.Debug( _
								AssemblyName, _
								ClassName, _
								"AddRange", _
								String.Format( _
								"Unable to add Ip Addresses. The Ip Address value of {0} is " & _
								"invalid.", _
								FromIpAddress))

						' An invalid starting address gives code 11.
						Response.SetResponse( _
											ResponseStatus.Failure, _
											11, _
											ErrorNamespaceId, _
											"InternetProtocolAddressError")

					End If

				End If

			Catch ex As Exception

				Log.Error( _
				AssemblyName, _
								ClassName, _
								"AddRange", _
								String.Format( _
								"The exception {0} occurred while attempting to add an IP Address range.", _
								ex.Message))

				' An exception, for example from Byte.Parse or from Entry returning Nothing during
				' rollback, stops all further work. It is reported as code 1 with the stack trace
				' in AdvancedErrors.
				Response.SetResponse( _
						ResponseStatus.Failure, _
						1, _
						ErrorNamespaceId, _
						"Generic")
				Response.AdvancedErrors = String.Format("The following exception occurred while " & _
						"attempting to add an IP Address range: {0}.", _
						ex.StackTrace)

			End Try

		Else

			Log.Debug( _
					AssemblyName, _
					ClassName, _
					"AddRange", _
					String.Format( _
					"The Account Id: {0} has insufficient permissions to add an IP Address " & _
					"range.", _
					SystemSetting.CurrentLogin.AccountId))

			' A failed permission check gives code 1 with the SecurityError key, as in Add.
			Response.SetResponse( _
					ResponseStatus.Failure, _
					1, _
					ErrorNamespaceId, _
					"SecurityError")

		End If

		Return Response

	End Function

	''' <summary>
	''' Returns a range of IpAddresses
	''' </summary>
	Public Function Range(ByVal FromIpAddress As String, ByVal ToIpValue As Byte, _
	ByVal IpMask As String) As InternetProtocolAddressCollection

		' The method builds a new collection from entries already in this list. It does no
		' permission check, never consults the engine and saves nothing.
		Dim Result As New InternetProtocolAddressCollection 'hold ips.
		Dim SearchCriteria As New List(Of String)

		Log.Debug( _
			AssemblyName, _
			ClassName, _
			"Range", _
			String.Format( _
			"Attempting to retrieve IP Addresses (FromIpAddress: {0}, ToIpValue: {1}, " & _
			"IpMask: {2}).", _
			FromIpAddress, _
			ToIpValue, _
			IpMask))

		' The mask matters here only for the overflow guard below, so a mask that fails the guard
		' yields an empty result.
		If IpMask.Length = 0 Then IpMask = FromIpAddress

		' get the current server Ip Address base and value.
		Dim CurrentSplit() As String = FromIpAddress.Split(".".ToCharArray)
		Dim CurrentBase As String = CurrentSplit(0) & "." & _
																CurrentSplit(1) & "." & _
																CurrentSplit(2) & "."
		' This parse sits outside any Try, so malformed input throws to the caller.
		Dim CurrentValue As Byte = Byte.Parse(CurrentSplit(3))

		' get the new server Ip Address base and value.
		Dim NewSplit() As String = IpMask.Split(".".ToCharArray)
		Dim NewBase As String = NewSplit(0) & "." & _
															NewSplit(1) & "." & _
															NewSplit(2) & "."
		Dim NewValue As Byte = Byte.Parse(NewSplit(3))
		Dim CurrentIteration As Integer

		' An end octet equal to or below the start returns an empty collection. Unlike AddRange,
		' an equal end does not select the single start address.
		If ToIpValue > CurrentValue Then

			If CInt(NewValue) + (CInt(ToIpValue) - CInt(CurrentValue)) <= 255 Then

				For CurrentIteration = CurrentValue To ToIpValue

					Log.Debug( _
						AssemblyName, _
						ClassName, _
						"Range", _
						String.Format( _
						"Adding Search Criteria (Ip Address: {0})", _
						CurrentBase & CurrentIteration.ToString))

					SearchCriteria.Add(CurrentBase & CurrentIteration.ToString)

				Next

			End If

			' The result follows this list's order, not the criteria order. Matching ignores case
			' under the invariant culture, and an address missing from the list is not fetched,
			' unlike in Entry.
			For Each InternetProtocolAddress As InternetProtocolAddress In Me
				For Each IpAddress As String In SearchCriteria
					If String.Compare( _
							InternetProtocolAddress.Ip, _
							IpAddress, _
							True, _
							Globalization.CultureInfo.InvariantCulture) = 0 Then
						' The single-argument Add resolves to the base list's Add, not the Friend
						' overload, so nothing is validated or saved.
						Result.Add(InternetProtocolAddress)
					End If
				Next
			Next

		End If

		Return Result

	End Function

	''' <summary>
	''' Will check if the objects exist within the BaseCollection.
	''' </summary>
	Public Overloads Function Contains( _
	ByVal IpAddress As String, _
	ByRef InternetProtocolAddressRef As InternetProtocolAddress) As Boolean

		' On a match the base lookup fills the ByRef reference. Entry and Add rely on this to get
		' the existing object.
		Return MyBase.Contains(IpAddress, InternetProtocolAddressRef)

	End Function

	''' <summary>
	''' Will check if the objects exist within the List.
	''' </summary>
	Public Overloads Function Contains(ByVal IpAddress As String) As Boolean

		' This form only reports presence. AddRange uses it to skip addresses already in the list.
		Return MyBase.Contains(IpAddress)

	End Function

End Class
