' Country holds one country's codes, its translated name and its counties, and lets a permitted,
' non-demo login add a county to it; CountryCollection caches Country objects by code and fills
' gaps from CountryEngine on demand. Counties are not read at construction: the first read of
' Counties builds a CountyCollection through CountyEngine.GetCounties and keeps it, and later
' reads reuse it after calling Clean. CreateCounty relies on that cache both for its duplicate
' check and for appending the county it has just created, so the new county appears without a
' reload. Outcomes come back as Result objects carrying a status, a number and translation keys,
' not as exceptions.
#Region " Imports "

Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Language

#End Region

''' <summary>
''' Every property shown is read-only, so the codes and name are fixed at construction; only the
''' cached county list changes afterwards, and only code in this assembly can construct one because
''' the constructor is Friend.
''' </summary>
Public NotInheritable Class Country
    Inherits HelmDataObject


#Region "Declarations"

    ''' <summary>
    ''' Passed as the class argument of each Log call so that log lines from this type can be told
    ''' apart.
    ''' </summary>
    Private ClassName As String = "Country"

    Private _countryCode As String
    Private _extendedCountryCode As String
    Private _countryName As String
    Private _countryIsoCode As String
    ''' <summary>
    ''' Stays Nothing until Counties is first read; Nothing means the list has not been loaded,
    ''' which CreateCounty also checks before appending to it.
    ''' </summary>
    Private _counties As CountyCollection = Nothing

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Values are stored as given with no validation; a Nothing CountryCode is accepted here, but
    ''' Key later calls ToString on it and would throw. The dates go only to the base constructor.
    ''' </summary>
    Friend Sub New(ByVal CountryCode As String, ByVal ExtendedCountryCode As String, ByVal CountryName As String, ByVal CountryIsoCode As String, ByVal CreationDate As Date, ByVal LastModifiedDate As Date)
        MyBase.New(CreationDate, LastModifiedDate)

        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        _countryCode = CountryCode
        _extendedCountryCode = ExtendedCountryCode
        _countryName = CountryName
        _countryIsoCode = CountryIsoCode
    End Sub

#End Region

#Region "Public Functions"

    Public ReadOnly Property CountryCode() As String
        Get
            Return _countryCode
        End Get
    End Property

    Public ReadOnly Property ExtendedCountryCode() As String
        Get
            Return _extendedCountryCode
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            ' The stored name is treated as a translation key and passed through the translation
            ' engine on every read, so the result is not cached; CreateCounty's success message
            ' uses the raw stored value instead.
            Return Base.TranslationEngine.GetInstance.Translation.Translate(_countryName)
        End Get
    End Property

    Public ReadOnly Property IsoCode() As String
        Get
            Return _countryIsoCode
        End Get
    End Property

    ''' <summary>
    ''' Default indexer, so country("KNT") is shorthand for this; it goes through Counties, which
    ''' loads the list on first use, and passes both the county code and this country's code to
    ''' Entry.
    ''' </summary>
    Default Public ReadOnly Property County(ByVal CountyCode As String) As County
        Get
            Return Counties.Entry(CountyCode, _countryCode)
        End Get
    End Property

    Public ReadOnly Property Counties() As CountyCollection
        Get
            ' First read: build an empty collection and have CountyEngine fill it for this country
            ' code; the collection is kept so later reads skip that call.
            If _counties Is Nothing Then
                _counties = New CountyCollection
                CountyEngine.GetCounties(_countryCode, _counties)
            Else
                ' Later reads never reload from CountyEngine; they only call Clean on the cached
                ' collection before returning it.
                _counties.Clean()
            End If
            Return _counties
        End Get
    End Property

    Public Overrides ReadOnly Property Key() As String
        Get
            ' The country code is the object's key, and CountryCollection.Entry looks countries up
            ' by that same code.
            Return _countryCode.ToString
        End Get
    End Property

#Region "Create "


    ''' <summary>
    ''' This Function creates a new County for this Country.
    ''' </summary>
    ''' <param name="CountyCode">Sets the County Code.</param>
    ''' <param name="CountyName">Sets the County Name.</param>
    ''' <returns>A Result Object.</returns>
    Public Function CreateCounty(ByVal CountyCode As String, ByVal CountyName As String) As Result

        ' Each exit path sets this through SetResponse; if an exception follows a success
        ' response, the Catch overwrites it with the generic failure.
        Dim _result As New Result
        Dim _createResult As Result = Nothing
        Dim _county As County = Nothing

        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCounty", "Attempting to create County.")

        ' The demo check comes first and sits outside the Try, so a demo login is refused before
        ' permissions are consulted, and an exception raised here reaches the caller instead of
        ' becoming a Result.
        If CoreEngine.GetInstance().IsCurrentLoginDemo Then
            SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCounty", "The current Login is for Demonstration only. A County cannot be created.")
            _result.SetResponse(ResponseStatus.Failure, 5, TranslationConstants.ErrorTranslationFileName, TranslationConstants.Generic)
            Return _result
        End If

        ' The permission check is also outside the Try; only the validation and creation below are
        ' wrapped.
        If PermissionEngine.GetInstance.CheckPermission("UpdateGeographicalSettings") Then
            ' Check for permission to update Geographical settings.
            Try

                ' A Nothing CountyCode throws here and ends in the Catch with the Generic failure
                ' rather than the geographical one.
                If CountyCode.Length = 0 Then
                    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCounty", String.Format("Unable to create County {0} as the County Code is an invalid length.", CountyCode))
                    _result.SetResponse(ResponseStatus.Failure, 5, TranslationConstants.ErrorTranslationFileName, TranslationConstants.GeographicalError, String.Format("countyname={0}", CountyName))
                ElseIf Counties.Contains(CountyCode & "|" & _countryCode) Then
                    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCounty", String.Format("Unable to create County {0} as the County of this code already exists.", CountyCode))
                    _result.SetResponse(ResponseStatus.Failure, 7, TranslationConstants.ErrorTranslationFileName, TranslationConstants.GeographicalError)
                Else
                    ' Attempt to create the County.
                    _createResult = CountyEngine.Create(CountyCode, _countryCode, CountyName, _county)

                    ' Only the status of the engine's Result is inspected; its own messages are
                    ' not copied into the returned Result.
                    If _createResult.Status = ResponseStatus.Success Then
                        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCounty", String.Format("Successfully created County {0} for Country {1}.", CountyCode, CountryCode))
                        ' The parameter string packs name=value pairs separated by a pipe, e.g.
                        ' "countyname=Kent|countryname=United Kingdom".
                        _result.SetResponse(ResponseStatus.Success, 4, TranslationConstants.SuccessTranslationFileName, TranslationConstants.GeographicalSuccess, String.Format("countyname={0}|countryname={1}", CountyName, _countryName))

                        ' Add the County to the Counties collection.
                        If Not _counties Is Nothing Then
                            _counties.Add(_county)
                        End If
                    Else
                        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCounty", String.Format("Failed to create County {0} for Country {1}.", CountyCode, CountryCode))
                        _result.SetResponse(ResponseStatus.Failure, 8, TranslationConstants.ErrorTranslationFileName, TranslationConstants.GeographicalError)
                    End If
                End If
            Catch ex As Exception
                SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCounty", String.Format("The exception {0} occurred while attempting to create a County.", ex.Message))
                _result.SetResponse(ResponseStatus.Failure, 1, TranslationConstants.ErrorTranslationFileName, TranslationConstants.Generic)
                ' The caller receives the stack trace in AdvancedErrors, while the log line above
                ' records only the message.
                _result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a County: {0}.", ex.StackTrace)
            End Try
        Else
            ' The Account does not have Permission to create Counties.
            SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCounty", String.Format("The Account Id: {0} has insufficient permissions to create a County.", SystemSetting.CurrentLogin.AccountId))
            ' Both the demo and the permission refusals return failure without touching the county
            ' list.
            _result.SetResponse(ResponseStatus.Failure, 1, TranslationConstants.ErrorTranslationFileName, TranslationConstants.SecurityError)
        End If

        Return _result
    End Function

#End Region

#End Region

End Class

''' <summary>
''' List of Country objects that acts as a read-through cache: Entry answers from memory when it
''' can, and otherwise fetches the country once and adds it.
''' </summary>
Public NotInheritable Class CountryCollection
    Inherits SOLTAVIK.Base.HelmObjectList(Of Country)


#Region "Declarations"

    Private Const ClassName As String = "CountryCollection"

    ''' <summary>
    ''' Shadows the base indexer to return Country directly; it indexes by position, whereas Entry
    ''' looks up by country code.
    ''' </summary>
    Default Public Shadows ReadOnly Property Item(ByVal Index As Int32) As Country
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

#End Region

#Region "Constructor"

    Public Sub New()
        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

#End Region

#Region "Public Functions"

    Public Shadows ReadOnly Property Entry(ByVal CountryCode As String) As Country
        Get
            Dim _entry As Country = Nothing
            Dim _getResult As Result = Nothing

            Try

                ' Contains fills _entry when the code is present, so a hit returns without calling
                ' CountryEngine.
                If Not Contains(CountryCode, _entry) Then
                    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Country Code {0} is not in the collection. Attempting to retrieve the Country from the database.", CountryCode))

                    ' Example: the first Entry("GB") misses, fetches the country and adds it; a
                    ' second Entry("GB") is then served by Contains.
                    _getResult = CountryEngine.GetInstance.GetCountry(CountryCode, _entry)
                    ' Only a successful, non-Nothing fetch is cached, so a failed lookup is tried
                    ' again on the next call.
                    If (_getResult.Status = ResponseStatus.Success) AndAlso (Not _entry Is Nothing) Then
                        Add(_entry)
                    End If
                End If
            Catch ex As Exception
                ' Exceptions are logged and swallowed; the property then returns whatever _entry
                ' holds, which is Nothing unless a country was already obtained.
                SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Country Code {1} from the collection.", ex.Message, CountryCode))
            End Try

            ' Callers must be ready for Nothing when the code is unknown or the fetch fails.
            Return _entry
        End Get
    End Property

    ''' <summary>
    ''' Overloads adds this signature beside the base Contains members and forwards to the base;
    ''' CountryRef receives the match, which Entry depends on.
    ''' </summary>
    Public Overloads Function Contains(ByVal CountryCode As String, ByRef CountryRef As Country) As Boolean
        Return MyBase.Contains(CountryCode, CountryRef)
    End Function

#End Region

End Class
