Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

''' <summary>
''' Manages geographical settings, including the setup of countries, states and regions
''' </summary>
Public NotInheritable Class GeographicalSettings

    Private Const ClassName As String = "GeographicalSettings"

    ''' <summary>
    ''' Cache of the country list, left Nothing until the Countries property is first read;
    ''' CreateCountry appends newly created countries to it.
    ''' </summary>
    Private _countries As CountryCollection = Nothing

    ''' <summary>
    ''' Creates a GeographicalSettings object
    ''' </summary>
    Friend Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

    ''' <summary>
    ''' Loads lazily: the first read creates the collection and has CountryEngine fill it, and every
    ''' later read calls Clean on that same instance and returns it, so all callers share one
    ''' collection object.
    ''' </summary>
    Public ReadOnly Property Countries() As CountryCollection
        Get
            If _countries Is Nothing Then
                _countries = New CountryCollection
                CountryEngine.GetInstance.GetCountries(_countries)
            Else
                _countries.Clean()
            End If
            Return _countries
        End Get
    End Property

    ''' <summary>
    ''' Creates a new Country
    ''' </summary>
    ''' <param name="CountryCode">The unique HOST ID for the Country</param>
    ''' <param name="ExtendedCountryCode">The unique Extended ID for the Country</param>
    ''' <param name="CountryName">The name of the Country</param>
    ''' <param name="CountryIsoCode">The ISO code of the Country</param>
    ''' <returns>A result object indicating whether the creation was successful or not. If not, a reason as to why will be provided</returns>
    Public Function CreateCountry(ByVal CountryCode As String, ByVal ExtendedCountryCode As String, _
    ByVal CountryName As String, ByVal CountryIsoCode As String) As Result

        ' Exactly one branch below sets the response: demo login, missing permission, duplicate
        ' code, bad code lengths, engine failure, success, or an exception, each with its own
        ' status, number and category.
        Dim Result As New Result

        Dim ProcessResult As Result = Nothing
        Dim NewCountry As Country = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCountry", "Attempting to create Country.")

        ' The demo test runs before the permission test, so a demonstration login is refused with
        ' number 5 even when it holds the UpdateGeographicalSettings permission.
        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCountry", "The current Login is for Demonstration only. A Country cannot be created.")
            Result.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

        ElseIf PermissionEngine.GetInstance.CheckPermission("UpdateGeographicalSettings") Then
            Try
                ' Reading Countries here loads the cache on first use, so the duplicate check can
                ' trigger the initial fetch from CountryEngine.
                If Countries.Contains(CountryCode) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCountry", String.Format("Unable to create Country {0} as a Country with this code already exists.", CountryCode))
                    Result.SetResponse(ResponseStatus.Failure, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "GeographicalError")

                ElseIf CountryCode.Length = 4 AndAlso ExtendedCountryCode.Length = 2 Then
                    ' Reached only when CountryCode is exactly 4 characters and
                    ' ExtendedCountryCode exactly 2, for example "1234" and "AB"; "123" or "ABC"
                    ' fall through to failure number 2. NewCountry is handed to the engine and
                    ' added to the cache on success.
                    ProcessResult = CountryEngine.GetInstance.Create(CountryCode, ExtendedCountryCode, CountryName, CountryIsoCode, NewCountry)
                    If ProcessResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCountry", String.Format("Successfully created Country {0}.", CountryCode))
                        Result.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "GeographicalSuccess")

                        ' The Countries read above has already set the field, so on success the
                        ' new country joins the cached list that later reads of Countries return.
                        If Not _countries Is Nothing Then
                            _countries.Add(NewCountry)
                        End If
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCountry", String.Format("Failed to create Country {0}.", CountryCode))
                        Result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "GeographicalError")
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCountry", String.Format("Unable to create Country {0} as the Country Code(s) are of invalid length.", CountryCode))
                    Result.SetResponse(ResponseStatus.Failure, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "GeographicalError")
                End If
            Catch Exception As Exception
                Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCountry", String.Format("The exception {0} occurred while attempting to create a Country.", Exception.Message))
                ' A Nothing CountryCode that gets past the duplicate check throws on .Length and
                ' lands here; the log keeps only the message, while AdvancedErrors carries the
                ' stack trace back to the caller.
                Result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Country: {0}.", Exception.StackTrace)
            End Try
        Else
            ' Failure number 1 is reused under several categories, so callers must read the
            ' category ("GeographicalError", "Generic", "SecurityError") together with the number
            ' to tell these cases apart.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCountry", String.Format("The Account Id: {0} has insufficient permissions to create a Country.", SystemSetting.CurrentLogin.AccountId))
            Result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return Result

    End Function

End Class 'GeographicalSettings
