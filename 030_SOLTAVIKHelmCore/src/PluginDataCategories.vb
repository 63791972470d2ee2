Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics

''' <summary>
''' Collection of PluginDataCategory objects. PluginData finds entries by each category's Key:
''' account id, GUID and name joined by bars.
''' </summary>
Public NotInheritable Class PluginDataCategories
    Inherits HelmObjectList(Of PluginDataCategory)

    '   This class defines a collection of plugin data category objects.
#Region " Properties "

    Private Const CLASS_NAME As String = "PluginDataCategories"

#End Region

    '   Public class variables.
#Region " Constructors "

    Public Sub New()
        MyBase.New()

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", _
            "Creating a new object instance.")
    End Sub

#End Region

End Class
