' Holds package extra features keyed by their link id and loads missing entries from storage on
' demand. Entry first looks in the list through Contains, which converts the id to the string key
' used by the base list. Only on a miss does it ask PackageExtraFeatureEngine for the record, and
' it adds the record so later lookups find it in the list.
#Region " Imports "

Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

#End Region

Public NotInheritable Class PackageExtraFeatureCollection

    Inherits HelmObjectList(Of PackageExtraFeature)

#Region " Class Members "

    Private Const ClassName As String = "PackageExtraFeatureCollection"

#End Region

#Region " Constructors "

    Friend Sub New()

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

    End Sub

#End Region

#Region " Public Properties "

    ''' <exclude />
    Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) As PackageExtraFeature
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <exclude />
    Public ReadOnly Property Entry(ByVal PackageExtraFeatureId As Integer) As PackageExtraFeature
        Get

            Dim packageExtraFeature As PackageExtraFeature = Nothing
            Dim result As Result = Nothing

            Try

                ' On a hit, Contains fills packageExtraFeature, so no engine call is made.
                If Not Contains(PackageExtraFeatureId, packageExtraFeature) Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Package Extra Feature Id {0} is not in the collection. Attempting to retrieve the Package Extra Feature from the database.", PackageExtraFeatureId))
                    result = PackageExtraFeatureEngine.GetInstance.GetExtraFeature(PackageExtraFeatureId, packageExtraFeature)

                    ' Only a successful fetch that returned an object is added to the list.
                    If result.Status = ResponseStatus.Success AndAlso Not packageExtraFeature Is Nothing Then Add(packageExtraFeature)

                End If

            Catch ex As Exception

                ' Errors are logged and not rethrown, so callers get the current value of
                ' packageExtraFeature instead of an exception.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Package Extra Feature from the collection.", ex.Message))

            End Try

            Return packageExtraFeature

        End Get
    End Property

#End Region

#Region " Public Methods "

    ''' <exclude />
    Public Overloads Function Contains(ByVal PackageExtraFeatureId As Integer, ByRef PackageExtraFeatureRef As PackageExtraFeature) As Boolean

        ' The integer id is converted to the string form that PackageExtraFeature.Key produces
        ' from the same id.
        Return MyBase.Contains(PackageExtraFeatureId.ToString(), PackageExtraFeatureRef)

    End Function

#End Region

End Class
