Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm
Imports SOLTAVIK.Base

''' <summary>
''' Defines the SOLTAVIK.Helm.Core.TemplateCollection class.
''' </summary>
Public Class TemplateCollection
	Inherits HelmObjectList(Of Template)

#Region " Member Variables "
	Private Const ClassName As String = "TemplateCollection"
#End Region

#Region " Constructors "
	''' <summary>
	''' Creates a new object instance of the SOLTAVIK.Helm.Core.TemplateCollection class.
	''' </summary>
	Public Sub New()
		MyBase.New()

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

	End Sub
#End Region

#Region " Properties "
	''' <summary>
	''' Get - the SOLTAVIK.Helm.Core.Template based on the index provided.
	''' </summary>
	''' <param name="Index">The index of the SOLTAVIK.Helm.Core.Template to retrieve.</param>
	Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As Template
		Get
			Return MyBase.Item(Index)
		End Get
	End Property
#End Region

#Region " Methods "
	''' <summary>
	''' Adds a collection of SOLTAVIK.Helm.Core.Template to the collection.
	''' </summary>
	''' <param name="TemplatesRef">Passing by reference the collection to add.</param>
	Public Shadows Sub AddRange(ByRef TemplatesRef As TemplateCollection)

		Dim Template As Template
		For Each Template In TemplatesRef

			' Each incoming template is renumbered to follow the existing items, e.g. adding three
			' templates to a collection of two gives them ids 3, 4 and 5. They are the same
			' objects as in TemplatesRef, so their ids change there too. Ids stay unique only if
			' the existing ones run from 1 to Count.
			Template.ResequenceTemplateId(MyBase.Count + 1)
			MyBase.Add(Template)

		Next

	End Sub
	''' <summary>
	''' Returns whether the specified SOLTAVIK.Helm.Core.Template exists within the collection.
	''' </summary>
	''' <param name="TemplateId">The SOLTAVIK.Helm.Core.Template's id to look for.</param>
	''' <param name="TemplateRef">Passing by reference the reference to place the SOLTAVIK.Helm.Core.Template.</param>
	Public Shadows Function Contains(ByVal TemplateId As Integer, ByRef TemplateRef As Template) As Boolean

		' Converts the id to the same string form that Template.Key produces.
		Return MyBase.Contains(CStr(TemplateId), TemplateRef)

	End Function
#End Region

End Class
