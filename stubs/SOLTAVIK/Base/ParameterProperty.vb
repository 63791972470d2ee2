' Stand-in for Helm's base assembly (SOLTAVIK.Base): named values, as the parameters of a broker task and
' the settings a provider reports.
Imports System.Collections
Imports System.Text

Namespace SOLTAVIK.Base

    ''' <summary>A name and its value.</summary>
    Public Class NameValueBase
        Inherits HelmObjectBase

        Private ReadOnly _name As String
        Private _value As String

        Public Sub New(ByVal Name As String, ByVal Value As String)
            _name = Name
            _value = Value
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property

        Public Property Value() As String
            Get
                Return _value
            End Get
            Set(ByVal value As String)
                _value = value
            End Set
        End Property

        Public Overrides ReadOnly Property Key() As String
            Get
                Return _name
            End Get
        End Property

    End Class

    ''' <summary>Named values, found by name.</summary>
    Public Class NameValueBaseCollection
        Inherits HelmObjectList(Of NameValueBase)
    End Class

    ''' <summary>A parameter of a task.</summary>
    Public Class ParameterProperty
        Inherits NameValueBase

        Public Sub New(ByVal Name As String, ByVal Value As String)
            MyBase.New(Name, Value)
        End Sub

    End Class

    ''' <summary>The parameters of a task, in the order they were added (a CollectionBase, as the core
    ''' clears it through one).</summary>
    Public Class ParameterPropertyCollection
        Inherits CollectionBase

        ''' <summary>The parameter at this position.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Integer) As ParameterProperty
            Get
                Return DirectCast(List(Index), ParameterProperty)
            End Get
        End Property

        Public Sub Add(ByVal Parameter As ParameterProperty)
            List.Add(Parameter)
        End Sub

        Public Sub Add(ByVal Name As String, ByVal Value As String)
            List.Add(New ParameterProperty(Name, Value))
        End Sub

        ''' <summary>Adds the parameters of another collection.</summary>
        Public Sub AddRange(ByVal Parameters As ParameterPropertyCollection)
            For Each parameter As ParameterProperty In Parameters
                List.Add(parameter)
            Next
        End Sub

        ''' <summary>The parameter of that name (whatever its case), or Nothing.</summary>
        Public ReadOnly Property Entry(ByVal Name As String) As ParameterProperty
            Get
                For Each parameter As ParameterProperty In List
                    If String.Equals(parameter.Name, Name, StringComparison.OrdinalIgnoreCase) Then Return parameter
                Next
                Return Nothing
            End Get
        End Property


        Public Function Contains(ByVal Name As String) As Boolean
            Return Entry(Name) IsNot Nothing
        End Function

        ''' <summary>name=value pairs joined by "&amp;", in order; the same parameters give the same text.</summary>
        Public Overrides Function ToString() As String
            Dim text As New StringBuilder()
            For Each parameter As ParameterProperty In List
                If text.Length <> 0 Then text.Append("&"c)
                text.Append(parameter.Name).Append("="c).Append(parameter.Value)
            Next
            Return text.ToString()
        End Function

    End Class

End Namespace
