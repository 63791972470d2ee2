' Holds aliases that pair a name with a type, plus a list of them that is searched by name without
' regard to case. Each AliasMap derives a loop variable name from its alias and strips the
' enclosing characters from its type, while its Mapping is assigned after construction. ToString
' combines all three into a For Each header. The collection keeps entries in insertion order, and
' lookups return the first entry whose name matches.
Imports System.Globalization
Imports SOLTAVIK.Helm.Diagnostics

Namespace Reflection

    Friend NotInheritable Class AliasMap

#Region " Constants "

        Private ClassName As String = "AliasMap"

#End Region

#Region " Variable Declarations "

        Private _alias As String = Nothing
        Private _object As String = Nothing
        Private _type As String

#End Region

#Region " Constructors "

        Friend Sub New(ByVal AliasName As String, ByVal AliasType As String)
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

            _alias = AliasName
            ' Drops the first and last characters, so "[Domain]" becomes "Domain"; a type string
            ' shorter than two characters makes Substring throw.
            _type = AliasType.Substring(1, AliasType.Length - 2)
        End Sub

#End Region

#Region " Component Properties "

        Friend ReadOnly Property Name() As String
            Get
                Return _alias
            End Get
        End Property

        Friend ReadOnly Property Target() As String
            Get
                ' Drops the first character of the alias and appends "obj", so "$site" yields
                ' "siteobj"; an empty alias throws.
                Return _alias.Substring(1) + "obj"
            End Get
        End Property

        Friend Property Mapping() As String
            Get
                Return _object
            End Get
            Set(ByVal Value As String)
                _object = Value
            End Set
        End Property

        Friend ReadOnly Property Type() As String
            Get
                Return _type
            End Get
        End Property

#End Region

#Region " Common Methods "

        ''' <summary>
        ''' Declared Overloads rather than Overrides, so calls through an Object reference get the
        ''' base ToString; Target "siteobj", Type "Domain" and Mapping "sites" give "For Each
        ''' siteobj As Domain In sites".
        ''' </summary>
        Public Overloads Function ToString() As String
            Return String.Format("For Each {0} As {1} In {2}", Target, Type, Mapping)
        End Function

#End Region

    End Class

    Friend NotInheritable Class AliasMapCollection
        Inherits CollectionBase

        Private Const ClassName As String = "AliasMapCollection"

#Region " Constructors "

        Friend Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub

#End Region

#Region " Basic Set Methods "

        Friend Function Add(ByVal AliasMapping As AliasMap) As Integer
            Return InnerList.Add(AliasMapping)
        End Function

        Friend Function Entry(ByVal Name As String) As AliasMap
            Dim _Return As Boolean = False
            Dim _AliasMapping As AliasMap = Nothing

            For Each _AliasMapping In InnerList
                If String.Compare(_AliasMapping.Name, Name, True, CultureInfo.InvariantCulture) = 0 Then
                    _Return = True
                    Exit For
                End If
            Next

            ' Without this reset a miss would return the last entry, since the For Each variable
            ' keeps the final element after the loop ends.
            If Not _Return Then _AliasMapping = Nothing
            Return _AliasMapping
        End Function

        Friend Function Item(ByVal Index As Integer) As AliasMap
            Return CType(InnerList(Index), AliasMap)
        End Function

        Friend Function Contains(ByVal Name As String, ByRef AliasMappingRef As AliasMap) As Boolean
            Dim _Return As Boolean = False

            ' The ByRef argument is itself the loop variable, so on a match the caller receives
            ' the first entry with that name; unlike Entry, this comparison uses the current
            ' culture.
            For Each AliasMappingRef In InnerList
                If String.Compare(AliasMappingRef.Name, Name, True) = 0 Then
                    _Return = True
                    Exit For
                End If
            Next

            If Not _Return Then AliasMappingRef = Nothing
            Return _Return
        End Function

#End Region

    End Class

End Namespace
