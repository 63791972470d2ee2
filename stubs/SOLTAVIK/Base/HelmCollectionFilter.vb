' Stand-in for Helm's base assembly (SOLTAVIK.Base): the filter a HelmObjectList is searched with. A
' criterion names a property path of the objects ("Type.Code", "Roles.Contains(5|String)"), an operator
' and the value as text.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Reflection

Namespace SOLTAVIK.Base

    ''' <summary>How a criterion compares. The core's files name each comparison in several ways.</summary>
    Public Enum FilterOperators
        ''' <summary>Same value: numbers and enums as numbers, flags as flags, text whatever its case.</summary>
        Equal = 0
        [Equals] = Equal
        EqualTo = Equal
        Equals_e = Equal
        IsEqualTo = Equal
        NotEqual = 1
        NotEquals = NotEqual
        NotEqualTo = NotEqual
        NotEquals_e = NotEqual
        GreaterThan = 2
        GreaterThanOrEqual = 3
        GreaterThanEqual = GreaterThanOrEqual
        GreaterThanOrEqualTo = GreaterThanOrEqual
        IsBiggerOrEqual_e = GreaterThanOrEqual
        LessThan = 4
        LessThanOrEqual = 5
        LessThanEqual = LessThanOrEqual
        LessThanOrEqualTo = LessThanOrEqual
        IsSmallerOrEqual_e = LessThanOrEqual
        ''' <summary>The text holds the value, whatever its case.</summary>
        [Like] = 6
        ''' <summary>The text is the value, case and all.</summary>
        Exactly = 7
    End Enum

    ''' <summary>How a criterion joins the one it is added to. And binds before Or.</summary>
    Public Enum FilterAssociationEnum
        [And] = 0
        [AndAlso] = [And]
        AndAssociation = [And]
        [Or] = 1
        [OrElse] = [Or]
        Or_e = [Or]
    End Enum

    ''' <summary>Criteria that an object must all meet.</summary>
    Public Class HelmCollectionFilter

        Private ReadOnly _criteria As New List(Of HelmCollectionFilterCriteria)

        Public ReadOnly Property Criteria() As List(Of HelmCollectionFilterCriteria)
            Get
                Return _criteria
            End Get
        End Property

        Public Function Matches(ByVal Item As Object) As Boolean
            For Each criterion As HelmCollectionFilterCriteria In _criteria
                If Not criterion.Matches(Item) Then Return False
            Next
            Return True
        End Function

    End Class

    ''' <summary>
    ''' One comparison, with the criteria added to it: "a" with b added by Or and c added to b by And reads
    ''' a Or (b And c).
    ''' </summary>
    Public Class HelmCollectionFilterCriteria

        Private ReadOnly _propertyName As String
        Private ReadOnly _operator As FilterOperators
        Private ReadOnly _value As String
        Private ReadOnly _added As New List(Of KeyValuePair(Of FilterAssociationEnum, HelmCollectionFilterCriteria))

        Public Sub New(ByVal PropertyName As String, ByVal [Operator] As FilterOperators, ByVal Value As String)
            _propertyName = PropertyName
            _operator = [Operator]
            _value = If(Value, String.Empty)
        End Sub

        ''' <summary>Joins a criterion to this one and hands it back, so that more can be joined to it.</summary>
        Public Function AddCriteria(ByVal Criteria As HelmCollectionFilterCriteria, ByVal Association As FilterAssociationEnum) As HelmCollectionFilterCriteria
            _added.Add(New KeyValuePair(Of FilterAssociationEnum, HelmCollectionFilterCriteria)(Association, Criteria))
            Return Criteria
        End Function

        Public Function Matches(ByVal Item As Object) As Boolean
            ' Terms joined by And form a group; the groups are joined by Or.
            Dim groupResult As Boolean = Compare(Item)
            For Each entry As KeyValuePair(Of FilterAssociationEnum, HelmCollectionFilterCriteria) In _added
                If entry.Key = FilterAssociationEnum.Or Then
                    If groupResult Then Return True
                    groupResult = entry.Value.Matches(Item)
                Else
                    groupResult = groupResult AndAlso entry.Value.Matches(Item)
                End If
            Next
            Return groupResult
        End Function

        Private Function Compare(ByVal Item As Object) As Boolean
            Dim actual As Object = ReadPath(Item, _propertyName)
            Dim text As String = If(actual Is Nothing, String.Empty, Convert.ToString(actual, CultureInfo.InvariantCulture))
            Select Case _operator
                Case FilterOperators.Exactly
                    Return String.Equals(text, _value, StringComparison.Ordinal)
                Case FilterOperators.Like
                    Return text.IndexOf(_value, StringComparison.OrdinalIgnoreCase) >= 0
            End Select
            Dim ordering As Integer = Order(actual, text)
            Select Case _operator
                Case FilterOperators.Equal
                    Return ordering = 0
                Case FilterOperators.NotEqual
                    Return ordering <> 0
                Case FilterOperators.GreaterThan
                    Return ordering > 0
                Case FilterOperators.GreaterThanOrEqual
                    Return ordering >= 0
                Case FilterOperators.LessThan
                    Return ordering < 0
                Case Else
                    Return ordering <= 0
            End Select
        End Function

        ''' <summary>Orders the object's value against the criterion's: as numbers where both are, as
        ''' flags where the value is one, else as text ignoring case.</summary>
        Private Function Order(ByVal Actual As Object, ByVal Text As String) As Integer
            Dim expectedNumber As Decimal
            If Actual IsNot Nothing AndAlso (Actual.GetType().IsEnum OrElse IsNumber(Actual)) AndAlso
               Decimal.TryParse(_value, NumberStyles.Float, CultureInfo.InvariantCulture, expectedNumber) Then
                Return Convert.ToDecimal(Actual, CultureInfo.InvariantCulture).CompareTo(expectedNumber)
            End If
            Dim expectedFlag As Boolean
            If TypeOf Actual Is Boolean AndAlso Boolean.TryParse(_value, expectedFlag) Then
                Return DirectCast(Actual, Boolean).CompareTo(expectedFlag)
            End If
            Return String.Compare(Text, _value, StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function IsNumber(ByVal Value As Object) As Boolean
            Select Case Type.GetTypeCode(Value.GetType())
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                     TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>Follows a path of properties and method calls; a call's arguments are written
        ''' value|TypeName, separated by commas. Nothing where a step finds nothing.</summary>
        Private Shared Function ReadPath(ByVal Item As Object, ByVal Path As String) As Object
            Dim current As Object = Item
            For Each part As String In SplitPath(Path)
                If current Is Nothing Then Return Nothing
                Dim open As Integer = part.IndexOf("("c)
                If open < 0 Then
                    current = ReadProperty(current, part)
                Else
                    current = CallMethod(current, part.Substring(0, open), part.Substring(open + 1, part.LastIndexOf(")"c) - open - 1))
                End If
            Next
            Return current
        End Function

        Private Shared Function SplitPath(ByVal Path As String) As List(Of String)
            Dim parts As New List(Of String)
            Dim depth As Integer = 0
            Dim start As Integer = 0
            For index As Integer = 0 To Path.Length - 1
                Select Case Path(index)
                    Case "("c
                        depth += 1
                    Case ")"c
                        depth -= 1
                    Case "."c
                        If depth = 0 Then
                            parts.Add(Path.Substring(start, index - start))
                            start = index + 1
                        End If
                End Select
            Next
            parts.Add(Path.Substring(start))
            Return parts
        End Function

        Private Shared Function ReadProperty(ByVal Target As Object, ByVal Name As String) As Object
            For Each candidate As PropertyInfo In Target.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                If String.Equals(candidate.Name, Name, StringComparison.OrdinalIgnoreCase) AndAlso candidate.GetIndexParameters().Length = 0 Then
                    Return candidate.GetValue(Target, Nothing)
                End If
            Next
            Throw New MissingMemberException(Target.GetType().FullName, Name)
        End Function

        Private Shared Function CallMethod(ByVal Target As Object, ByVal Name As String, ByVal ArgumentText As String) As Object
            Dim arguments As New List(Of Object)
            If ArgumentText.Length > 0 Then
                For Each argument As String In ArgumentText.Split(","c)
                    Dim parts() As String = argument.Split("|"c)
                    Dim argumentType As Type = If(parts.Length > 1, Type.GetType("System." & parts(1).Trim(), True, True), GetType(String))
                    arguments.Add(Convert.ChangeType(parts(0).Trim(), argumentType, CultureInfo.InvariantCulture))
                Next
            End If
            For Each candidate As MethodInfo In Target.GetType().GetMethods(BindingFlags.Public Or BindingFlags.Instance)
                If String.Equals(candidate.Name, Name, StringComparison.OrdinalIgnoreCase) Then
                    Dim parameters() As ParameterInfo = candidate.GetParameters()
                    If parameters.Length = arguments.Count AndAlso
                       Array.TrueForAll(Enumerable.Range(0, parameters.Length).ToArray(), Function(i) arguments(i) Is Nothing OrElse parameters(i).ParameterType.IsInstanceOfType(arguments(i))) Then
                        Return candidate.Invoke(Target, arguments.ToArray())
                    End If
                End If
            Next
            Throw New MissingMethodException(Target.GetType().FullName, Name)
        End Function

    End Class

End Namespace
