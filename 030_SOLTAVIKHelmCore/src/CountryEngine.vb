Imports System.Data
Imports System.Data.SqlClient
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

''' <summary>
''' Data access for Country: creates one through Country.Save and reads one or all rows through the
''' CountryGet and CountriesGet stored procedures.
''' </summary>
Friend NotInheritable Class CountryEngine

#Region "Declarations"

    'Create a shared variable for the one and only instance of the CountryEngine
    Private Shared _engine As CountryEngine

    Private Const ClassName As String = "CountryEngine"

#End Region

#Region "Constructors"

    'Create a private constructor to ensure the class can only be instantiated by internal method(s)
    Private Sub New()
        'Write a debug line to indicate the class was instantiated successfully
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

#End Region

#Region "Methods (Shared)"

    ''' <summary>
    ''' Creates the instance on the first call and hands the same one back on every later call.
    ''' </summary>
    Friend Shared Function GetInstance() As CountryEngine
        ' The CountryEngine is a singleton object as we only
        ' need a single instance to manage all instances of Country
        ' instantiate the CountryEngine if we haven't already got an instance
        If _engine Is Nothing Then
            _engine = New CountryEngine()
        End If
        ' return the instance to the caller
        Return _engine
    End Function

#End Region

#Region "Methods (Friend)"

    ''' <summary>
    ''' Builds a Country whose creation and last-modified times come from one UtcNow reading, so
    ''' both are equal, then saves it. CountryRef is assigned before Save runs, so the caller still
    ''' holds the new object when Save fails or throws. Check the Result, not CountryRef, to know
    ''' whether it was stored.
    ''' </summary>
    Friend Function Create(ByVal CountryCode As String, _
        ByVal ExtendedCountryCode As String, _
        ByVal CountryName As String, _
        ByVal CountryIsoCode As String, _
        ByRef CountryRef As Country) As Result

        'Save the current date and time to a variable
        Dim CurrentDateAndTime As DateTime
        CurrentDateAndTime = DateTime.UtcNow

        Dim CountryResult As Result = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Country.")
        Try
            'Instantiate the Country object
            CountryRef = New Country( _
                CountryCode, _
                ExtendedCountryCode, _
                CountryName, _
                CountryIsoCode, _
                CurrentDateAndTime, _
                CurrentDateAndTime)
            ' Flags the object as not yet stored before Save is called on it.
            CountryRef.IsNew = True

            'Save the new Country
            CountryResult = CountryRef.Save()

            'Verify the Country was created successfully
            If CountryResult.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                    String.Format("Successfully created Country (Code: {0}, Name: {1}).", _
                        CountryRef.CountryCode, CountryRef.Name))

            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                    String.Format("Failed to create Country (Code: {0}, Name: {1}).", _
                        CountryCode, CountryName))

            End If

        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                String.Format("The exception {0} occurred while attempting to create a Country.", _
                    ex.Message))
            ' Any exception, including one raised inside Save, replaces the result with a generic
            ' error. The stack trace goes to AdvancedErrors and only the message goes to the log.
            CountryResult = New Result()
            CountryResult.SetResponse(ResponseStatus.Error, _
                1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            CountryResult.AdvancedErrors = String.Format( _
                "The following exception occurred while attempting to create a Country: {0}.", _
                ex.StackTrace)

        End Try

        ' return the result of the operation to the caller
        Return CountryResult

    End Function

    ''' <summary>
    ''' Looks up one Country by code. A missing row is still reported as success and leaves
    ''' CountryRef as the caller passed it, so callers must test CountryRef as well as the status. A
    ''' non-zero return from CountryGet sets no response at all, and the Result comes back as newly
    ''' constructed.
    ''' </summary>
    Friend Function GetCountry(ByVal CountryCode As String, _
            ByRef CountryRef As Country) As Result

        ' create a new result object to store the result of the functions operation
        Dim CountryResponse As New Result()

        ' create a new GetCountry sql connection
        Dim cnGetCountry As New SqlConnection()
        ' set the status of the CountryReader object
        Dim CountryReader As IDataReader = Nothing

        ' write debug information to the log
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetCountry", _
            "Attempting to retrieve a Country from the database.")
        'Set the connection string
        cnGetCountry.ConnectionString = HelmData.GetInstance().GetConnStr()

        ' Only SqlException is caught here. A cast failure in the reads below, such as a DBNull in
        ' one of the columns, leaves this method as an exception. Finally still releases the
        ' reader and the connection.
        Try
            ' open new sql Helm connection
            cnGetCountry.Open()

            ' write debug information to the log
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetCountry", _
               String.Format("Executing stored procedure CountryGet with parameters (@CountryCode: {0}).", _
               CountryCode))
            ' call the CountryGet stored procedure and store the result in the CountryReader object
            Dim nRowsAffected As Integer = Helm4DB.CountryGet(cnGetCountry, CountryCode, CountryReader)

            ' verify that the stored procedure completed successfully
            If nRowsAffected = 0 Then

                'Verify that a Country record has been returned
                If CountryReader.Read() Then
                    'Create a country object and pass the information to the calling method
                    Dim TempCountryCode As String = CStr(CountryReader("CountryCode"))
                    Dim TempExtendedCountryCode As String = CStr(CountryReader("ExtendedCountryCode"))
                    Dim TempCountryName As String = CStr(CountryReader("CountryName"))
                    Dim TempCountryIsoCode As String = CStr(CountryReader("CountryIsoCode"))
                    ' The date columns hold tick counts (100-nanosecond units, 10,000,000 per
                    ' second) and are read back as UTC.
                    Dim TempCreationDate As DateTime = _
                        New DateTime(CLng(CountryReader("CreationDate")), DateTimeKind.Utc)
                    Dim TempLastModifiedDate As DateTime = _
                        New DateTime(CLng(CountryReader("LastModifiedDate")), DateTimeKind.Utc)
                    CountryRef = New Country(TempCountryCode, TempExtendedCountryCode, TempCountryName, TempCountryIsoCode, _
                        TempCreationDate, TempLastModifiedDate)

                    ' When no row was read, the reader is not closed here and is released by the
                    ' Dispose in Finally.
                    CountryReader.Close()
                End If

                ' write debug information to the log
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetCountry", _
                    "The stored procedure CountryGet executed successfully.")
                ' set the response object to show success
                CountryResponse.SetResponse(ResponseStatus.Success, _
                    2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=CountryGet")
            End If

        Catch sqle As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetCountry", _
                "The stored procedure CountryGet failed with the following exceptions...")
            ' update the response object to show failure
            CountryResponse.SetResponse(ResponseStatus.Error, _
                3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=CountryGet")

            ' pass the error numbers to the response object
            For Each sqlErr As SqlError In sqle.Errors
                ' write the call to the log file
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetCountry", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                    sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
            Next sqlErr
            CountryResponse.AdvancedErrors = String.Format( _
                "An exception occurred while attempting to retrieve a Country: {0}", sqle.StackTrace)

        Finally
            'Close the reader
            If Not CountryReader Is Nothing Then
                CountryReader.Dispose()
            End If
            'Close the connection
            If cnGetCountry.State = ConnectionState.Open Then
                cnGetCountry.Close()
                cnGetCountry.Dispose()
            End If
        End Try

        ' return the result of the operation to the caller
        Return CountryResponse

    End Function

    ''' <summary>
    ''' Appends every row returned by CountriesGet to CountriesRef. The caller must pass an existing
    ''' collection, and entries already in it are not cleared here. As in GetCountry, a non-zero
    ''' return sets no response, and only SqlException is caught.
    ''' </summary>
    Friend Function GetCountries(ByRef CountriesRef As CountryCollection) As Result

        ' create a new result object to store the result of the functions operation
        Dim CountriesResponse As New Result()

        ' create a new GetCountries sql connection
        Dim cnGetCountries As New SqlConnection()
        ' set the status of the CountriesReader object
        Dim CountriesReader As IDataReader = Nothing
        'Declare variable for Country object
        Dim CountryRef As Country = Nothing

        ' write debug information to the log
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetCountries", _
            "Attempting to retrieve Countries from the database.")

        'Set the connection string
        cnGetCountries.ConnectionString = HelmData.GetInstance().GetConnStr()

        Try
            ' open new sql Helm connection
            cnGetCountries.Open()

            ' write debug information to the log
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetCountries", _
                "Executing stored procedure CountriesGet with no parameters.")
            ' call the CountriesGet stored procedure and store the result in the CountriesReader object
            Dim nRowsAffected As Integer = Helm4DB.CountriesGet(cnGetCountries, CountriesReader)

            ' verify that the stored procedure completed successfully
            If nRowsAffected = 0 Then

                ' create a collection of Country objects from the records returned by the procedure
                'Verify that Country records have been returned
                While CountriesReader.Read()
                    'Create a Country object and pass the information to the calling method
                    Dim TempCountryCode As String = CStr(CountriesReader("CountryCode"))
                    Dim TempExtendedCountryCode As String = CStr(CountriesReader("ExtendedCountryCode"))
                    Dim TempCountryName As String = CStr(CountriesReader("CountryName"))
                    Dim TempCountryIsoCode As String = CStr(CountriesReader("CountryIsoCode"))
                    ' Same tick-count conversion as GetCountry. The column names and types read
                    ' here must stay in step with those read there.
                    Dim TempCreationDate As DateTime = _
                            New DateTime(CLng(CountriesReader("CreationDate")), DateTimeKind.Utc)
                    Dim TempLastModifiedDate As DateTime = _
                        New DateTime(CLng(CountriesReader("LastModifiedDate")), DateTimeKind.Utc)
                    CountryRef = New Country(TempCountryCode, TempExtendedCountryCode, TempCountryName, TempCountryIsoCode, _
                        TempCreationDate, TempLastModifiedDate)

                    CountriesRef.Add(CountryRef)

                End While

                CountriesReader.Close()

                ' write debug information to the log
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetCountries", _
                    "The stored procedure CountriesGet executed successfully.")
                ' set the response object to show success
                CountriesResponse.SetResponse(ResponseStatus.Success, _
                    2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=CountriesGet")

            End If

        Catch sqle As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetCountries", _
                "The stored procedure CountriesGet failed with the following exceptions...")
            ' update the response object to show failure
            CountriesResponse.SetResponse(ResponseStatus.Error, _
                3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=CountriesGet")

            ' pass the error numbers to the response object
            For Each sqlErr As SqlError In sqle.Errors
                ' write the call to the log file
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetCountries", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                    sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
            Next sqlErr
            CountriesResponse.AdvancedErrors = String.Format( _
                "An exception occurred while attempting to retrieve Countries: {0}", sqle.StackTrace)

        Finally
            'Close the reader
            If Not CountriesReader Is Nothing Then
                CountriesReader.Dispose()
            End If
            'Close the connection
            If cnGetCountries.State = ConnectionState.Open Then
                cnGetCountries.Close()
                cnGetCountries.Dispose()
            End If
        End Try

        ' return the result of the operation to the caller
        Return CountriesResponse

    End Function

#End Region

End Class
