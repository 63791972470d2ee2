Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports System
Imports System.Collections.Generic

''' -----------------------------------------------------------------------------
''' Class	: PluginDataItems
''' -----------------------------------------------------------------------------
''' <summary>
''' This class contains a list of plugin data items.
''' </summary>
''' <remarks>
''' This cannot be creatable from clients as the Core Framework is responsible 
''' for managing the Plugin object list.
''' </remarks>
''' -----------------------------------------------------------------------------
Public NotInheritable Class PluginDataItems
    Inherits HelmObjectList(Of PluginDataItem)

    Private Const CLASS_NAME As String = "PluginDataItems"

    ''' <summary>
    ''' The default constructor.
    ''' </summary>
    Public Sub New()
        ' Holds PluginDataItem objects. Each one is identified by its Key, which is the
        ' account, the uppercased plugin GUID, the category and the item name joined by "|".
        MyBase.New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
    End Sub

End Class
