' Stand-in for Helm's base assembly (SOLTAVIK.Base): the keyed list that every collection of the core
' builds on (a List(Of T), as the core's collections cast themselves to one).
Imports System.Collections.Generic

Namespace SOLTAVIK.Base

    ''' <summary>
    ''' Objects in the order they were added, found by index or by their Key (whatever its case). The key is
    ''' read at each look-up, so an object whose key changes after a save is found under the new one.
    ''' </summary>
    Public Class HelmObjectList(Of T As IHelmObject)
        Inherits List(Of T)

        Public Sub New()
        End Sub

        ''' <summary>The object with this key, or Nothing.</summary>
        Public ReadOnly Property Entry(ByVal Key As String) As T
            Get
                Dim found As T = Nothing
                Contains(Key, found)
                Return found
            End Get
        End Property

        ''' <summary>The object at this position.</summary>
        Public ReadOnly Property Entry(ByVal Index As Integer) As T
            Get
                Return Item(Index)
            End Get
        End Property


        ''' <summary>The keys in order, separated by ", " (the core writes them into its log).</summary>
        Public ReadOnly Property Keys() As String
            Get
                Return String.Join(", ", ConvertAll(Function(i) i.Key))
            End Get
        End Property

        ''' <summary>The objects as a list (this list itself).</summary>
        Public ReadOnly Property Items() As List(Of T)
            Get
                Return Me
            End Get
        End Property

        ''' <summary>The objects as a list (this list itself).</summary>
        Public ReadOnly Property Values() As List(Of T)
            Get
                Return Me
            End Get
        End Property

        ''' <summary>True when an object has this key; it is handed back in Item.</summary>
        Public Overloads Function Contains(ByVal Key As String, ByRef Item As T) As Boolean
            For Each candidate As T In Me
                If String.Equals(candidate.Key, Key, StringComparison.OrdinalIgnoreCase) Then
                    Item = candidate
                    Return True
                End If
            Next
            Return False
        End Function


        Public Overloads Function Contains(ByVal Key As String) As Boolean
            Dim found As T = Nothing
            Return Contains(Key, found)
        End Function

        ''' <summary>Drops the objects marked deleted.</summary>
        Public Sub Clean()
            RemoveAll(Function(i) i.IsDeleted)
        End Sub

        ''' <summary>Adds to Target every object that meets all the filter's criteria.</summary>
        Public Sub Filter(ByVal Filter As HelmCollectionFilter, ByVal Target As HelmObjectList(Of T))
            For Each candidate As T In Me
                If Filter.Matches(candidate) Then Target.Add(candidate)
            Next
        End Sub

    End Class

End Namespace
