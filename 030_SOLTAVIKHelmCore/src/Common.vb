''' <summary>
''' Conversions of values read from the database.
''' </summary>
Friend NotInheritable Class Common

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Nothing for a database null (DBNull), the value itself otherwise.
    ''' </summary>
    Friend Shared Function ConvertDBNullToNull(ByVal Value As Object) As Object
        If Value Is Nothing OrElse TypeOf Value Is DBNull Then
            Return Nothing
        End If
        Return Value
    End Function

End Class
