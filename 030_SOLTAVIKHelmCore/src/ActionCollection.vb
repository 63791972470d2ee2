' Stores Action objects in the inner list of CollectionBase and looks them up by name; only code
' in this assembly can add entries.
Imports SOLTAVIK.Helm.Diagnostics

''' <summary>
''' Represents a collection of System Actions
''' </summary>
Public NotInheritable Class ActionCollection
    Inherits CollectionBase
    Private Const ClassName As String = "ActionCollection"
    Public Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

    ''' <summary>
    ''' Scans the list in order and returns the first action whose Name matches the argument,
    ''' case-sensitive, under the invariant culture. It returns Nothing when no action matches. It
    ''' also returns Nothing if the scan throws, after logging the exception instead of rethrowing
    ''' it.
    ''' </summary>
    Default Public ReadOnly Property Entry(ByVal Name As String) As Action
        Get
            Dim lValue As Action = Nothing
            Try
                Dim lAction As Action
                For Each lAction In Me
                    If String.Compare(lAction.Name, Name, False, _
                                System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                        lValue = lAction
                        Exit For
                    End If
                Next
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", _
                    String.Format("The exception {0} occurred while attempting to retrieve the Action {1} from the collection.", _
                        ex.Message, Name))
            End Try
            Return lValue
        End Get
    End Property
    ''' <summary>
    ''' There is no duplicate check, so if two actions share a name, Entry returns the one added
    ''' first.
    ''' </summary>
    Friend Sub Add(ByVal ActionObj As Action)
        InnerList.Add(ActionObj)
    End Sub
End Class
