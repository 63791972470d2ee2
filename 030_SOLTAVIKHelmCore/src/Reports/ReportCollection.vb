' Lists Report objects and adds lookups by position, id, name and system status. Id lookups go
' through the base list's string key, which matches Report.Key, the report id as a string. Name
' lookups scan the list in order and stop at the first match. ExcludeSystem builds a separate
' collection holding only non-system reports.
Imports SOLTAVIK.Base

Imports SOLTAVIK.Helm.Diagnostics

Namespace Reports
    Public Class ReportCollection
        Inherits HelmObjectList(Of Report)

        Private Const CLASS_NAME As String = "ReportCollection"

#Region "Properties"
        ''' <summary>
        ''' Gives positional access through the base Item, so the index follows the list's order.
        ''' </summary>
        Public Default ReadOnly Property Reports(ByVal Index As Integer) As Report
            Get
                Return (Me.Item(Index))
            End Get
        End Property

        Friend ReadOnly Property Entry(ByVal ReportName As String) As Report
            Get
                Dim foundReport As Report = Nothing

                For Each r As Report In Me
                    ' Uses the = operator, whose case handling follows the Option Compare setting,
                    ' unlike Contains(String), which ignores case explicitly. Returns the first
                    ' match, or Nothing if none matches.
                    If r.Name = ReportName Then
                        foundReport = r
                        Exit For
                    End If
                Next

                Return foundReport
            End Get
        End Property
#End Region

#Region "Methods"

        Public Overloads Function Contains(ByVal ReportId As Integer, ByRef ReportRef As Report) As Boolean
            ' The id is turned into the same string form Report.Key uses, so both must stay in
            ' step.
            Return MyBase.Contains(ReportId.ToString(), ReportRef)
        End Function

        Public Overloads Function Contains(ByRef ReportRef As Report) As Boolean
            ' Matches by key only, so a different Report instance with the same id counts as
            ' contained.
            Return MyBase.Contains(ReportRef.Key)
        End Function

        Friend Overloads Function Contains(ByVal ReportId As Integer) As Boolean
            Return MyBase.Contains(ReportId.ToString())
        End Function

        Friend Overloads Function Contains(ByVal ReportName As String) As Boolean
            Dim found As Boolean = False

            For Each r As Report In Me
                ' Ignores case with invariant culture, so "Sales" matches a report named "SALES".
                If String.Compare(r.Name, ReportName, True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                    found = True
                    Exit For
                End If
            Next

            Return found
        End Function

        Friend Function ExcludeSystem() As ReportCollection
            Dim collectionFilter As New HelmCollectionFilter
            Dim returnCollection As New ReportCollection

            ' Filters on the IsSystem property compared to the text "False", so only reports whose
            ' account id is not VoidInteger go into the returned collection.
            collectionFilter.Criteria.Add(New HelmCollectionFilterCriteria("IsSystem", FilterOperators.Equals, Boolean.FalseString))

            Filter(collectionFilter, DirectCast(returnCollection, HelmObjectList(Of Report)))

            Return returnCollection
        End Function
#End Region

        Public Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
        End Sub
    End Class
End Namespace
