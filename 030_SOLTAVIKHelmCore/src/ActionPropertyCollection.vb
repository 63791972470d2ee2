' Keeps a keyed list of ActionProperty objects on top of HelmObjectList and adds typed indexing, a
' build-and-add helper, and lookups by name, by object key or by numeric id. Entry is the lookup
' by name for the rest of the assembly. It goes through the by-name Contains, which fills its
' ByRef argument from the base list, so callers get the object itself rather than only a yes or
' no.
Option Explicit On

Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Security

'''<summary>
'''Collection class that holds the actions supported by each plugin.
'''</summary>
Public Class ActionPropertyCollection : Inherits SOLTAVIK.Base.HelmObjectList(Of ActionProperty)

#Region " Class Constants "

    Private Const CLASS_NAME As String = "ActionPropertyCollection"

#End Region


#Region " Constructors "

    '''<summary>
    '''Default constructor.
    '''</summary>
    Friend Sub New()
        MyBase.New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
    End Sub

#End Region


#Region " Public Methods "

    Default Public ReadOnly Property Item(ByVal Index As Integer) As ActionProperty
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when no property matches. An exception during the lookup is logged rather
    ''' than thrown, and the getter then returns whatever objRtn holds at that point.
    ''' </summary>
    Friend ReadOnly Property Entry(ByVal PropertyName As String) As ActionProperty
        Get
            Dim objRtn As ActionProperty = Nothing

            Try
                If Contains(PropertyName, objRtn) Then Return objRtn
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("The exception '{0}' occurred while attempting to retrieve the ActionProperty from the collection.", ex.Message))
            End Try

            Return objRtn
        End Get
    End Property

    Public Overloads Sub Add(ByVal PropertyName As String, ByVal FriendlyName As String, ByVal DataType As String, _
                    ByVal RegularExpression As String, ByVal MinimumValue As Integer, ByVal MaximumValue As Integer, ByVal [DefaultValue] As String, ByVal Required As Boolean, ByRef ActionPropertyRef As ActionProperty)

        ' Both date arguments get Date.Now, read separately, so the two values can differ
        ' slightly. ActionPropertyRef is assigned before the add, so the caller holds the new
        ' object even if adding it throws.
        ActionPropertyRef = New ActionProperty(PropertyName, FriendlyName, DataType, RegularExpression, MinimumValue, MaximumValue, [DefaultValue], Required, Date.Now, Date.Now)
        Me.Add(ActionPropertyRef)

    End Sub

    Public Overloads Function Contains(ByVal PropertyName As String, ByRef ActionPropertyRef As ActionProperty) As Boolean
        Return MyBase.Contains(PropertyName, ActionPropertyRef)
    End Function

    ''' <summary>
    ''' Matches on the object's Key alone, so a different instance with the same key counts as
    ''' contained.
    ''' </summary>
    Public Overloads Function Contains(ByRef ActionPropertyRef As ActionProperty) As Boolean
        Return MyBase.Contains(ActionPropertyRef.Key)
    End Function

    ''' <summary>
    ''' The integer id is turned into its decimal string and used as the key; for example, 42 is
    ''' looked up as "42".
    ''' </summary>
    Friend Overloads Function Contains(ByVal ActionPropertyId As Integer) As Boolean
        Return MyBase.Contains(ActionPropertyId.ToString)
    End Function

#End Region

End Class
