' Stand-in for Helm's base assembly (SOLTAVIK.Base): helpers for version numbers, dates and the checks of
' a property's value.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace SOLTAVIK.Base

    Public NotInheritable Class Utility

        Private Sub New()
        End Sub

        ''' <summary>Compares two dotted numbers part by part ("4.0.9" is below "4.0.17"); a missing part
        ''' counts as 0. Below zero when First is lower, zero when equal, above zero when higher.</summary>
        Public Shared Function CompareDottedNumber(ByVal First As String, ByVal Second As String) As Integer
            Dim firstParts() As String = If(First, String.Empty).Split("."c)
            Dim secondParts() As String = If(Second, String.Empty).Split("."c)
            For index As Integer = 0 To Math.Max(firstParts.Length, secondParts.Length) - 1
                Dim difference As Integer = PartOf(firstParts, index).CompareTo(PartOf(secondParts, index))
                If difference <> 0 Then Return difference
            Next
            Return 0
        End Function

        Private Shared Function PartOf(ByVal Parts() As String, ByVal Index As Integer) As Long
            Dim value As Long
            If Index < Parts.Length AndAlso Long.TryParse(Parts(Index).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, value) Then Return value
            Return 0
        End Function

        ''' <summary>The date as the current culture writes it short.</summary>
        Public Shared Function FormatDisplayDate(ByVal Value As Date) As String
            Return Value.ToString("d", CultureInfo.CurrentCulture)
        End Function

        ''' <summary>
        ''' True when Value suits a property: it matches the pattern where there is one; an integer type
        ''' takes a whole number, a boolean type True or False; Minimum and Maximum bound a number (or the
        ''' length of text) unless both are 0; tags ([$..] or [#..#]) only where they are allowed.
        ''' </summary>
        Public Shared Function CheckValue(ByVal Type As String, ByVal RegularExpression As Regex, ByVal MinimumValue As Integer, ByVal MaximumValue As Integer, ByVal AllowTagText As Boolean, ByVal Value As String) As Boolean
            Dim text As String = If(Value, String.Empty)
            If Not AllowTagText AndAlso (text.Contains("[$") OrElse text.Contains("[#")) Then Return False
            If RegularExpression IsNot Nothing AndAlso Not RegularExpression.IsMatch(text) Then Return False
            Dim kind As String = If(Type, String.Empty).Split("|"c)(0).Trim().ToLowerInvariant()
            Dim measure As Long
            Select Case kind
                Case "integer", "int", "number"
                    If Not Long.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, measure) Then Return False
                Case "boolean", "eboolean"
                    Dim flag As Boolean
                    Return Boolean.TryParse(text, flag)
                Case "enum"
                    Return True
                Case Else
                    measure = text.Length
            End Select
            If MinimumValue = 0 AndAlso MaximumValue = 0 Then Return True
            Return measure >= MinimumValue AndAlso measure <= MaximumValue
        End Function

    End Class

End Namespace
