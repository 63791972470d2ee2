Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports System
Imports System.Collections.Generic

''' -----------------------------------------------------------------------------
''' Class	: PluginDataProperties
''' -----------------------------------------------------------------------------
''' <summary>
''' This class contains a list of plugin data item properties.
''' </summary>
''' <remarks>
''' This cannot be creatable from clients as the Core Framework is responsible 
''' for managing the Plugin object list.
''' </remarks>
''' -----------------------------------------------------------------------------
Public NotInheritable Class PluginDataProperties
    Inherits HelmObjectList(Of PluginDataProperty)

    Private Const CLASS_NAME As String = "PluginDataProperties"

    ''' <summary>
    ''' The default constructor.
    ''' </summary>
    Public Sub New()
        ' Holds PluginDataProperty objects. PluginDataItem looks them up by the property Key,
        ' which is the owning item's Key followed by "|" and the property name.
        MyBase.New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
    End Sub

End Class
