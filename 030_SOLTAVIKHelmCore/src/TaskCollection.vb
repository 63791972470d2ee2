' Collects Task objects and renders them as one broker_command XML document. Each Add overload
' builds a Task from a different kind of target object and gives it an id equal to the
' collection's count plus one at that moment, so the first task added gets "1". The Xml property
' walks the tasks in list order and writes one machine element per task, holding its connection
' details and a target with a command, parameters, public properties and limits;
' CreateParameterElement builds each parameter element. Contains finds a task by its Key.
Imports System.Text
Imports System.Xml
Imports SOLTAVIK.Base
Imports SOLTAVIK.Base.Provider
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.GatewayBase
Imports SOLTAVIK.Helm
Imports SOLTAVIK.Helm.Diagnostics

''' <summary>
''' Defines the SOLTAVIK.Helm.Core.TaskCollection class.
''' </summary>
Public NotInheritable Class TaskCollection
	Inherits CollectionBase

#Region " Member Variables "
	Private Const ClassName As String = "TaskCollection"
#End Region

#Region " Constructors "
	Friend Sub New()
		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
	End Sub
#End Region

#Region " Properties "
	Default Friend ReadOnly Property Item(ByVal Index As Integer) As Task
		Get
			Return DirectCast(MyBase.List(Index), Task)
		End Get
	End Property
	''' <summary>
	''' Builds a new document on every read. Errors are logged and swallowed, so a caller can
	''' receive a document that stops at the task where the exception occurred, rather than an
	''' exception.
	''' </summary>
	Friend ReadOnly Property Xml() As XmlDocument
		Get
			Dim XmlDoc As New XmlDocument()
			Dim DeclarationNode As XmlDeclaration = Nothing

			Dim CommandElement As XmlElement = Nothing
			Dim ParameterNode As XmlElement = Nothing
			Dim PublicPropertyNode As XmlElement = Nothing
			Dim PublicPropertyElement As XmlElement = Nothing
			Dim LimitNode As XmlElement = Nothing
			Dim LimitElement As XmlElement = Nothing
			Dim MachineNode As XmlElement = Nothing
			Dim MachineElement As XmlElement = Nothing
			Dim TargetElement As XmlElement = Nothing
			Dim TaskNode As XmlElement = Nothing
			Dim Attribute As XmlAttribute = Nothing

			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Xml", "Attempting to generate the Task document.")

			Try

				'Processing instruction node
				DeclarationNode = XmlDoc.CreateXmlDeclaration("1.0", "UTF-8", "yes")

				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Xml", "Creating the broker_command node.")

				'Task node and attributes
				TaskNode = XmlDoc.CreateElement("broker_command")

				Attribute = XmlDoc.CreateAttribute("type")
				Attribute.Value = "Command"
				TaskNode.Attributes.Append(Attribute)

				Attribute = XmlDoc.CreateAttribute("CultureCode")
				' Taken from the calling thread's culture, which is the same culture the ToString
				' calls below use to format dates and numbers.
				Attribute.Value = Threading.Thread.CurrentThread.CurrentCulture.Name
				TaskNode.Attributes.Append(Attribute)

				' The document is still empty here, so DocumentElement is Nothing and InsertBefore
				' places the declaration at the end of the empty child list; appending the root
				' afterwards keeps the declaration first, as XML requires.
				XmlDoc.InsertBefore(DeclarationNode, XmlDoc.DocumentElement)
				XmlDoc.AppendChild(TaskNode)

				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Xml", "Creating the machines node.")

				'Machines
				MachineNode = XmlDoc.CreateElement("machines")
				TaskNode.AppendChild(MachineNode)

				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Xml", "Creating the tasks node list.")

				Dim Task As Task
				Dim Dependency As Task
				Dim DependencyList As StringBuilder
				' Each task gets its own machine element, even when several tasks share a
				' destination; the target and command are nested inside it, so document order
				' matches list order.
				For Each Task In Me.List

					'Machine element and attributes
					MachineElement = XmlDoc.CreateElement("machine")

					Attribute = XmlDoc.CreateAttribute("Destination")
					Attribute.Value = Task.DestinationIpAddress
					MachineElement.Attributes.Append(Attribute)

					Attribute = XmlDoc.CreateAttribute("Source")
					Attribute.Value = Task.SourceIpAddress
					MachineElement.Attributes.Append(Attribute)

					Attribute = XmlDoc.CreateAttribute("PortNumber")
					Attribute.Value = Task.PortNumber
					MachineElement.Attributes.Append(Attribute)

					Attribute = XmlDoc.CreateAttribute("Password")
					Attribute.Value = Task.Password
					MachineElement.Attributes.Append(Attribute)

					Attribute = XmlDoc.CreateAttribute("LastSynchronisedDate")
					' Formatted with the current culture's default date pattern.
					Attribute.Value = Task.ServerSynchronisedDate.ToString
					MachineElement.Attributes.Append(Attribute)

					MachineNode.AppendChild(MachineElement)

					'Broker task element and attributes
					TargetElement = XmlDoc.CreateElement("target")

					Attribute = XmlDoc.CreateAttribute("type")

					' For these three task types, a target server whose installed version compares
					' lower than the given dotted number gets the older type name; every other
					' case writes the enum member's own name, such as "Server".
					If Task.Type = SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceService AndAlso Utility.CompareDottedNumber(Task.TargetServer.VersionInstalled, "4.0.17.0") < 0 Then
						Attribute.Value = "DomainService"
					ElseIf Task.Type = SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceServiceExtension AndAlso Utility.CompareDottedNumber(Task.TargetServer.VersionInstalled, "4.0.17.0") < 0 Then
						Attribute.Value = "DomainServiceExtension"
					ElseIf Task.Type = SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceServiceBackup AndAlso Utility.CompareDottedNumber(Task.TargetServer.VersionInstalled, "4.0.17.18") < 0 Then
						Attribute.Value = "ServiceBackup"
					Else
						Attribute.Value = [Enum].GetName(GetType(SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum), Task.Type)
					End If

					TargetElement.Attributes.Append(Attribute)

					' Server tasks carry no Guid or Version attribute; every other type gets both.
					If Task.Type <> SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.Server Then

						Attribute = XmlDoc.CreateAttribute("Guid")
						Attribute.Value = Task.Guid
						TargetElement.Attributes.Append(Attribute)

						Attribute = XmlDoc.CreateAttribute("Version")
						Attribute.Value = Task.Version
						TargetElement.Attributes.Append(Attribute)

					End If

					MachineElement.AppendChild(TargetElement)

					CommandElement = XmlDoc.CreateElement("command")

					Attribute = XmlDoc.CreateAttribute("Name")
					Attribute.Value = Task.CommandName
					CommandElement.Attributes.Append(Attribute)

					Attribute = XmlDoc.CreateAttribute("Id")
					Attribute.Value = Task.TaskId.ToString
					CommandElement.Attributes.Append(Attribute)

					Attribute = XmlDoc.CreateAttribute("Key")
					Attribute.Value = Task.Key
					CommandElement.Attributes.Append(Attribute)

					Attribute = XmlDoc.CreateAttribute("IsSynchronising")
					Attribute.Value = Task.IsSynchronisation.ToString
					CommandElement.Attributes.Append(Attribute)

					' Dependencies are written as comma-separated task ids, and the trailing comma
					' is removed after the loop, so ids 2 and 5 give "2,5". The Count check
					' guarantees at least one id, so Remove never runs on an empty builder.
					If Task.Dependencies.Count > 0 Then

						DependencyList = New StringBuilder()
						Attribute = XmlDoc.CreateAttribute("Dependencies")

						For Each Dependency In Task.Dependencies

							DependencyList.Append(Dependency.TaskId)
							DependencyList.Append(",")

						Next
						DependencyList.Remove(DependencyList.Length - 1, 1)
						Attribute.Value = DependencyList.ToString
						CommandElement.Attributes.Append(Attribute)

					End If

					TargetElement.AppendChild(CommandElement)

					'Parameters
					ParameterNode = XmlDoc.CreateElement("parameters")

					' The parameters element is appended even when it is empty, so every command
					' has one; each value passes through CreateParameterElement.
					If Task.Parameters.Count <> 0 Then

						Dim Parameter As ParameterProperty
						For Each Parameter In Task.Parameters

							ParameterNode.AppendChild(CreateParameterElement(XmlDoc, Parameter.Name, Parameter.Value))

						Next

					End If

					CommandElement.AppendChild(ParameterNode)

					'Public properties
					PublicPropertyNode = XmlDoc.CreateElement("public_properties")

					' A Nothing PublicProperties collection yields an empty public_properties
					' element rather than an error.
					If Not Task.PublicProperties Is Nothing Then

						Dim PublicProperty As PublicProperty
						For Each PublicProperty In Task.PublicProperties

							PublicPropertyElement = XmlDoc.CreateElement("public_property")

							Attribute = XmlDoc.CreateAttribute("ProviderTypeCode")
							Attribute.Value = PublicProperty.ProviderTypeCode.ToString
							PublicPropertyElement.Attributes.Append(Attribute)

							Attribute = XmlDoc.CreateAttribute("Name")
							Attribute.Value = PublicProperty.Name
							PublicPropertyElement.Attributes.Append(Attribute)

							Attribute = XmlDoc.CreateAttribute("IsLocal")
							Attribute.Value = PublicProperty.IsLocal.ToString
							PublicPropertyElement.Attributes.Append(Attribute)

							' The value goes into a text node, so XmlDocument escapes markup
							' characters instead of letting them form elements.
							PublicPropertyElement.AppendChild(XmlDoc.CreateTextNode(PublicProperty.Value))
							PublicPropertyNode.AppendChild(PublicPropertyElement)

						Next

					End If

					CommandElement.AppendChild(PublicPropertyNode)

					'Limits
					LimitNode = XmlDoc.CreateElement("limits")

					' Limits may be Nothing; each limit becomes a Name and Value attribute pair,
					' with the value converted by ToString.
					If Task.Limits IsNot Nothing Then

						For Each Item As PackageLimit In Task.Limits

							LimitElement = XmlDoc.CreateElement("limit")

							Attribute = XmlDoc.CreateAttribute("Name")
							Attribute.Value = Item.Name
							LimitElement.Attributes.Append(Attribute)

							Attribute = XmlDoc.CreateAttribute("Value")
							Attribute.Value = Item.Value.ToString
							LimitElement.Attributes.Append(Attribute)

							LimitNode.AppendChild(LimitElement)

						Next

					End If

					CommandElement.AppendChild(LimitNode)

				Next

				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Xml", "Created the tasks node list.")

			Catch ex As Exception

				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Xml", String.Format("The exception {0} occurred while attempting to create the task document.", ex.ToString))

			End Try

			Return XmlDoc

		End Get
	End Property
#End Region

#Region " Methods "
	''' <summary>
	''' Adds a task as it is; unlike the overloads below, no id is generated.
	''' </summary>
	Friend Sub Add(ByRef TaskRef As Task)

		MyBase.List.Add(TaskRef)

	End Sub
	Friend Function Add(ByVal Name As String, ByVal ServerObj As Server, ByVal TaskParameters As ParameterPropertyCollection, ByVal IsSynchroniseTask As Boolean) As Task

		' The new task's id is the count before adding plus one, converted to a string; the same
		' rule applies in every overload below.
		Dim Task As New Task(CStr((MyBase.Count + 1)), Name, ServerObj, TaskParameters, IsSynchroniseTask)
		MyBase.List.Add(Task)
		Return Task

	End Function
	''' <summary>
	''' ServerExtension tasks are created without a synchronisation flag or public properties.
	''' </summary>
	Friend Function Add(ByVal Name As String, ByVal ServerExtensionObj As ServerExtension, ByVal TaskParameters As ParameterPropertyCollection) As Task

		Dim Task As New Task(CStr((MyBase.Count + 1)), Name, ServerExtensionObj, TaskParameters)
		MyBase.List.Add(Task)
		Return Task

	End Function

	Friend Function Add(ByVal Name As String, ByVal ServiceObj As Service, ByVal TaskParameters As ParameterPropertyCollection, ByVal PublicProperties As PublicPropertiesCollection) As Task

		Dim Task As New Task(CStr((MyBase.Count + 1)), Name, ServiceObj, TaskParameters, PublicProperties)
		MyBase.List.Add(Task)
		Return Task

	End Function

	Friend Function Add(ByVal Name As String, ByVal ServiceBackupObj As ServiceBackup, ByVal TaskParameters As ParameterPropertyCollection, ByVal PublicProperties As PublicPropertiesCollection) As Task

		Dim Task As New Task(CStr((MyBase.Count + 1)), Name, ServiceBackupObj, TaskParameters, PublicProperties)
		MyBase.List.Add(Task)
		Return Task

	End Function

	Friend Function Add(ByVal Name As String, ByVal DomainServiceObj As OnlineServiceService, ByVal TaskParameters As ParameterPropertyCollection, ByVal PublicProperties As PublicPropertiesCollection) As Task

		Dim Task As New Task(CStr((MyBase.Count + 1)), Name, DomainServiceObj, TaskParameters, PublicProperties)
		MyBase.List.Add(Task)
		Return Task

	End Function
  Friend Function Add(ByVal Name As String, ByVal ServiceExtensionObj As ServiceExtension, ByVal TaskParameters As ParameterPropertyCollection, ByVal PublicProperties As PublicPropertiesCollection) As Task

    Dim Task As New Task(CStr((MyBase.Count + 1)), Name, ServiceExtensionObj, TaskParameters, PublicProperties)
    MyBase.List.Add(Task)
    Return Task

  End Function
  Friend Function Add(ByVal Name As String, ByVal DomainServiceExtensionObj As OnlineServiceServiceExtension, ByVal TaskParameters As ParameterPropertyCollection, ByVal PublicProperties As PublicPropertiesCollection) As Task

		Dim Task As New Task(CStr((MyBase.Count + 1)), Name, DomainServiceExtensionObj, TaskParameters, PublicProperties)
		MyBase.List.Add(Task)
		Return Task

	End Function
	Friend Function Contains(ByVal Key As String, ByRef TaskRef As Task) As Boolean

		Dim Result As Boolean = False

		Dim Listing As Task
		For Each Listing In MyBase.List

			' String.Compare without options is case-sensitive and culture-aware. The first task
			' whose Key matches is returned through TaskRef, which is left unchanged when nothing
			' matches.
			If String.Compare(Listing.Key, Key) = 0 Then

				TaskRef = Listing
				Result = True
				Exit For

			End If

		Next Listing

		Return Result

	End Function
	''' <summary>
	''' Returns a parameter element with a Name attribute and the value as text; if creation throws,
	''' the exception message is logged and Nothing is returned.
	''' </summary>
	Private Function CreateParameterElement(ByRef TaskDocumentRef As XmlDocument, ByVal Name As String, ByVal Value As String) As XmlElement

		Dim ParameterElement As XmlElement = Nothing
		Dim ParameterAttribute As XmlAttribute = Nothing

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateParameterElement", String.Format("Attempting to create Parameter Element {0}.", Name))

		Try
			'Parameter
			ParameterElement = TaskDocumentRef.CreateElement("parameter")

			ParameterAttribute = TaskDocumentRef.CreateAttribute("Name")
			ParameterAttribute.Value = Name
			ParameterElement.Attributes.Append(ParameterAttribute)

			ParameterElement.AppendChild(TaskDocumentRef.CreateTextNode(Value))

		Catch ex As Exception

			Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CreateParameterElement", String.Format("The exception {0} occurred while attempting to create a Parameter Element.", ex.Message))

		End Try

		Return ParameterElement

	End Function
#End Region

End Class
