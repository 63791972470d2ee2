Imports System.Data.SqlClient
Imports SOLTAVIK.Helm.Core.BusinessObjects
Imports SOLTAVIK.Helm.Core.Collections
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports System.Xml

''' <summary>
''' AccountEngine provides the functionality of interacting with Accounts.
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class AccountEngine

#Region "Declarations"
    Shared _engine As AccountEngine

    'Class to write out to the logs, only declared once
    Private Const CLASS_NAME As String = "AccountEngine"

#End Region


#Region "Constructor"

    ''' <summary>
    ''' Default constructor.
    ''' </summary>
    ''' <remarks></remarks>
    Sub New()

        ' Sub New is not Private, so instances can also be created directly, apart from the
        ' one GetInstance shares.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")

    End Sub

#End Region

#Region "GetInstance"

    ''' <summary>
    ''' Provides static access to the class.
    ''' </summary>
    ''' <returns>Instance of the class.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetInstance() As AccountEngine

        ' The instance is created on the first call and the same one is returned afterwards.
        ' There is one per AppDomain because the field is Shared.
        If _engine Is Nothing Then _engine = New AccountEngine

        Return _engine

    End Function

#End Region

#Region "Member Functions"

#Region "Create"
    ''' <summary>
    ''' Creates a new Account withn the system.
    ''' </summary>
    ''' <param name="ParentAccountRef">Reference to a Parent Account object.</param>
    ''' <param name="AccountName">The unique name of the Account.</param>
    ''' <param name="AccountStatus">Status of Account.</param>
    ''' <param name="AccountRoleId">Sets the business logic for an Account.</param>
    ''' <param name="EmailAddress">Email address for billing purposes.</param>
    ''' <param name="CompanyName">Company name (Optional).</param>
    ''' <param name="AddressLine1">Address for billing purposes.</param>
    ''' <param name="AddressLine2">Address for billing purposes (Optional).</param>
    ''' <param name="AddressLine3">Address for billing purposes (Optional).</param>
    ''' <param name="Town">Town for billing purposes (Optional).</param>
    ''' <param name="CountyCode">County for billing purposes (Optional).</param>
    ''' <param name="Postcode">Postcode for billing purposes.</param>
    ''' <param name="CountryRef">Reference to a Country object.</param>
    ''' <param name="IsSignUp">Flag to indicate if the Account is a Customer or a SignUp.</param>
    ''' <param name="AccountRef">Reference tp an Account object.</param>
    ''' <returns>Result Object</returns>
    ''' <remarks></remarks>
    Friend Function Create(ByRef ParentAccountRef As Account, ByVal AccountName As String, ByVal AccountStatus As AccountStatusEnum, _
        ByVal AccountRoleId As Integer, ByVal EmailAddress As String, ByVal CompanyName As String, _
        ByVal AddressLine1 As String, ByVal AddressLine2 As String, ByVal AddressLine3 As String, _
        ByVal Town As String, ByVal CountyCode As String, ByVal Postcode As String, _
        ByRef CountryRef As Country, ByVal IsSignUp As Boolean, ByRef AccountRef As Account) As Result

        Dim Reply As Result = Nothing
        ' One UtcNow value is used for both the creation and last-modified dates, so a new
        ' Account starts with the two equal.
        Dim CreationDateUTC As DateTime = DateTime.UtcNow

        'Log entry:
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", "Attempting to create an Account.")

        ' Unlike the other methods, Create catches every exception type. A Nothing
        ' ParentAccountRef or CountryRef therefore ends up as an error Result here instead of
        ' reaching the caller.
        Try

            'Create a new Account object instance
            AccountRef = New Account(ParentAccountRef.AccountId, _
                -1, AccountName, AccountStatus, AccountRoleId, _
                EmailAddress, CompanyName, AddressLine1, AddressLine2, AddressLine3, _
                Town, CountyCode, CountryRef.CountryCode, Postcode, IsSignUp, CreationDateUTC, CreationDateUTC)

            'Update the Parent property of the new Account
            AccountRef.SetParent(ParentAccountRef)

            'Save the Account
            Reply = AccountRef.Save()

            'Check the response
            If Reply.Status = ResponseStatus.Success Then

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", _
                    String.Format("Successfully created Account (Identity: {0}, Name: {1}) as a child of Account Id {2}.", AccountRef.AccountId, AccountRef.Name, ParentAccountRef.AccountId))

            Else

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", _
                    String.Format("Failed to create Account {0} as a child of Account Id {1}.", AccountName, ParentAccountRef.AccountId))

            End If

        Catch ex As Exception

            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", _
                String.Format("The exception {0} occurred while attempting to create an Account.", ex.Message))

            ' Reply is replaced even if AccountRef.Save had already returned a Result, so the
            ' exception response always wins.
            Reply = New Result

            ' Response codes used throughout this class are 1 for any exception in Create, 2
            ' for success and 3 for a SqlException. Each always comes with the same identifier
            ' string and "Generic".
            Reply.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

            ' Only the stack trace goes into AdvancedErrors. The exception message appears
            ' only in the log entry above.
            Reply.AdvancedErrors = String.Format("The following exception occurred while attempting to create an Account: {0}.", ex.StackTrace)

        End Try

        'Return the result from adding the Account
        Return Reply

    End Function

#End Region

#Region "GetAccount"

    ''' <summary>
    ''' Retireves the details of an existing Account within the system.
    ''' </summary>
    ''' <param name="AccountId">The Id of the Account we wish to retrieve.</param>
    ''' <param name="AccountRef">An instance of an Account object.</param>
    ''' <returns>Result Object.</returns>
    ''' <remarks></remarks>
    Friend Function GetAccount(ByVal AccountId As Integer, ByRef AccountRef As Account) As Result

        'An instance of a new result object
        Dim Reply As New Result

        'Database connectivity objects
        Dim HelmConn As New SqlConnection
        ' The reader stays Nothing until AccountGet assigns it. The Finally block tests for
        ' Nothing because Open or the call can throw before that. On the success path the
        ' reader is closed inside Try and then disposed again in Finally.
        Dim HelmDataReader As IDataReader = Nothing

        'Begin by logging the event
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccount", "Attempting to retrieve an Account from the database.")

        'Get the database connection
        HelmConn.ConnectionString = HelmData.GetInstance.GetConnStr

        ' A non-zero return from AccountGet leaves Reply as constructed, with no SetResponse
        ' call, and leaves AccountRef unchanged. With a zero return and no row, AccountRef is
        ' also left unchanged, yet success is still reported, so callers have to check
        ' AccountRef themselves. Only the first row is read.
        Try

            'Open database connection
            HelmConn.Open()

            'Log the event
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccount", _
                String.Format("Executing stored procedure AccountGet with parameters (@AccountId: {0}).", AccountId))

            'Call the stored procedure to get an Account
            Dim ReturnValue As Integer = Helm4DB.AccountGet(HelmConn, AccountId, HelmDataReader)

            'Check the return value from the stored procedure
            If ReturnValue = 0 Then

                'Check to see if we were successful in reading the Account
                If HelmDataReader.Read Then

                    'Something was retrieved from the database, use this data to create the 
                    'instance of the Account which we are to return to the gateway
                    AccountRef = New Account( _
                        HelmDataReader.Item("ParentAccountId"), HelmDataReader.Item("AccountId"), _
                        HelmDataReader.Item("AccountName"), HelmDataReader.Item("AccountStatus"), _
                        HelmDataReader.Item("AccountRoleId"), HelmDataReader.Item("EmailAddress"), _
                        HelmDataReader.Item("CompanyName"), HelmDataReader.Item("AddressLine1"), _
                        HelmDataReader.Item("AddressLine2"), HelmDataReader.Item("AddressLine3"), _
                        HelmDataReader.Item("Town"), HelmDataReader.Item("CountyCode"), _
                        HelmDataReader.Item("CountryCode"), HelmDataReader.Item("Postcode"), _
                        HelmDataReader.Item("IsSignUp"), _
                        New DateTime(CLng(HelmDataReader.Item("CreationDate")), DateTimeKind.Utc), _
                        New DateTime(CLng(HelmDataReader.Item("LastModifiedDate")), DateTimeKind.Utc))

                    'Close the data reader out
                    HelmDataReader.Close()

                End If

                'Log the event
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccount", _
                    "The stored procedure AccountGet executed successfully.")

                'Set the response to sucess
                Reply.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", "storedprocedurename=AccountGet")

            End If

        Catch ex As SqlException

            'Log the event
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccount", _
                "The stored procedure AccountGet failed with the following exceptions...")

            'Something went wrong whilst trying to retrieve the object from the database, set an error response
            Reply.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic", "storedprocedurename=AccountGet")

            'Output all of the exceptions
            For Each SQLEx As SqlError In ex.Errors

                ' One SqlException can carry several SqlError entries, so each is logged
                ' separately with its procedure, number and message. The stack trace goes only
                ' into AdvancedErrors.
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccount", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SQLEx.Procedure, SQLEx.Number, SQLEx.Message))

            Next

            'If we get here, we failed to execute the stored procedure
            Reply.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve an Account (Account Id: {0}): {1}", AccountId, ex.StackTrace)

        Finally

            'Must ensure that the datareader is closed
            If Not HelmDataReader Is Nothing Then HelmDataReader.Dispose()

            'IMPORTANT - must remember to close the database connection
            If HelmConn.State = ConnectionState.Open Then

                HelmConn.Close()
                HelmConn.Dispose()

            End If

        End Try

        'Return the reply to the gateway
        Return Reply

    End Function

#End Region

#Region "Overloaded GetAccount - Find By Name"

    ''' <summary>
    ''' Retireves the details of an existing Account within the system.
    ''' </summary>
    ''' <param name="AccountName">The name of the Account we wish to retrieve.</param>
    ''' <param name="AccountRef">An instance of an Account object.</param>
    ''' <returns>Result Object.</returns>
    ''' <remarks></remarks>
    Friend Function GetAccount(ByVal AccountName As String, ByRef AccountRef As Account) As Result

        'An instance of a new result object
        Dim Reply As New Result

        'Database connectivity objects
        Dim HelmConn As New SqlConnection
        Dim HelmDataReader As IDataReader = Nothing

        'Begin by logging the event
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccount", "Attempting to retrieve an Account from the database.")

        'Get the database connection
        HelmConn.ConnectionString = HelmData.GetInstance.GetConnStr

        ' This follows the same flow as the lookup by id, using AccountGetByName. A zero
        ' return with no row still counts as success and leaves AccountRef as it was.
        Try

            'Open database connection
            HelmConn.Open()

            'Log the event
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccount", _
                String.Format("Executing stored procedure AccountGetByName with parameters (@AccountName: {0}).", AccountName))

            'Call the stored procedure to get an Account by its name
            Dim ReturnValue As Integer = Helm4DB.AccountGetByName(HelmConn, AccountName, HelmDataReader)

            'Check the return value from the stored procedure
            If ReturnValue = 0 Then

                'Check to see if we were successful in reading the Account
                If HelmDataReader.Read Then

                    'Something was retrieved from the database, use this data to create the 
                    'instance of the Account which we are to return to the gateway
                    AccountRef = New Account( _
                        HelmDataReader.Item("ParentAccountId"), HelmDataReader.Item("AccountId"), _
                        HelmDataReader.Item("AccountName"), HelmDataReader.Item("AccountStatus"), _
                        HelmDataReader.Item("AccountRoleId"), HelmDataReader.Item("EmailAddress"), _
                        HelmDataReader.Item("CompanyName"), HelmDataReader.Item("AddressLine1"), _
                        HelmDataReader.Item("AddressLine2"), HelmDataReader.Item("AddressLine3"), _
                        HelmDataReader.Item("Town"), HelmDataReader.Item("CountyCode"), _
                        HelmDataReader.Item("CountryCode"), HelmDataReader.Item("Postcode"), _
                        HelmDataReader.Item("IsSignUp"), _
                        New DateTime(CLng(HelmDataReader.Item("CreationDate")), DateTimeKind.Utc), _
                        New DateTime(CLng(HelmDataReader.Item("LastModifiedDate")), DateTimeKind.Utc))

                    'Close the data reader out
                    HelmDataReader.Close()

                End If

                'Log the event
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccount", _
                    "The stored procedure AccountGetByName executed successfully.")

                'Set the response to sucess
                Reply.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", "storedprocedurename=AccountGetByName")

            End If

        Catch ex As SqlException

            'Log the event
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccount", _
                "The stored procedure AccountGetByName failed with the following exceptions...")

            'Something went wrong whilst trying to retrieve the object from the database, set an error response
            Reply.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic", "storedprocedurename=AccountGetByName")

            'Output all of the exceptions
            For Each SQLEx As SqlError In ex.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccount", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SQLEx.Procedure, SQLEx.Number, SQLEx.Message))

            Next

            'If we get here, we failed to execute the stored procedure
            Reply.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve an Account (Account Name: {0}): {1}", AccountName, ex.StackTrace)

        Finally

            'Must ensure that the datareader is closed
            If Not HelmDataReader Is Nothing Then HelmDataReader.Dispose()

            'IMPORTANT - must remember to close the database connection
            If HelmConn.State = ConnectionState.Open Then

                HelmConn.Close()
                HelmConn.Dispose()

            End If

        End Try

        'Return the reply to the gateway
        Return Reply

    End Function

#End Region

#Region "GetAccounts"

    ''' <summary>
    ''' Retrieves the details for the child Accounts of an Account.
    ''' </summary>
    ''' <param name="ParentAccountId">The Account Id we want to retrieve the details for.</param>
    ''' <param name="AccountsRef">Reference to collection of child Account objects.</param>
    ''' <param name="IsSignUp">Retrieve Customers or SignUps.</param>
    ''' <returns>Result object.</returns>
    ''' <remarks></remarks>
    Private Function GetAccounts(ByVal ParentAccountId As Integer, ByVal IsSignUp As Boolean, ByRef AccountsRef As AccountCollection) As Result

        'An instance of a new result object
        Dim Reply As New Result

        'Database connectivity objects
        Dim HelmConn As New SqlConnection
        Dim HelmDataReader As IDataReader = Nothing

        'An instance of a Account object
        Dim Account As Account = Nothing

        'Begin by logging the event
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccounts", "Attempting to retrieve child Accounts from the database.")

        'Get the database connection
        HelmConn.ConnectionString = HelmData.GetInstance.GetConnStr

        ' Rows are appended to AccountsRef, which must already exist, and any items already in
        ' it are kept. CreationDate and LastModifiedDate hold .NET tick counts and are rebuilt
        ' as UTC values, so 864000000000 ticks is one day after DateTime.MinValue. A DBNull in
        ' either column makes CLng throw InvalidCastException. That exception is not caught
        ' here, and the rows read so far stay in the collection.
        Try

            'Open database connection
            HelmConn.Open()

            'Log the event
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccounts", _
                String.Format("Executing stored procedure AccountsGet with parameters (@ParentAccountId: {0}).", ParentAccountId))

            'Call the stored procedure to get a list of child Accounts for the given parent Account
            Dim ReturnValue As Integer = Helm4DB.AccountsGet(HelmConn, ParentAccountId, IsSignUp, HelmDataReader)

            'Check the return value from the stored procedure
            If ReturnValue = 0 Then

                'Read the collection of Account objects passed back.
                Do While HelmDataReader.Read()

                    'Create an instance of the Account
                    Account = New Account( _
                    HelmDataReader.Item("ParentAccountId"), HelmDataReader.Item("AccountId"), _
                    HelmDataReader.Item("AccountName"), HelmDataReader.Item("AccountStatus"), _
                    HelmDataReader.Item("AccountRoleId"), HelmDataReader.Item("EmailAddress"), _
                    HelmDataReader.Item("CompanyName"), HelmDataReader.Item("AddressLine1"), _
                    HelmDataReader.Item("AddressLine2"), HelmDataReader.Item("AddressLine3"), _
                    HelmDataReader.Item("Town"), HelmDataReader.Item("CountyCode"), _
                    HelmDataReader.Item("CountryCode"), HelmDataReader.Item("Postcode"), _
                    HelmDataReader.Item("IsSignUp"), _
                    New DateTime(CLng(HelmDataReader.Item("CreationDate")), DateTimeKind.Utc), _
                    New DateTime(CLng(HelmDataReader.Item("LastModifiedDate")), DateTimeKind.Utc))

                    'Add the Account object instance into the collection.
                    AccountsRef.Add(Account)

                Loop

                'Close the data reader out
                HelmDataReader.Close()

                'Log the event
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccounts", _
                    "The stored procedure AccountsGet executed successfully.")

                'set the response to sucess
                Reply.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", "storedprocedurename=AccountsGet")

            End If

        Catch ex As SqlException

            'Log the event
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccounts", _
                "The stored procedure AccountsGet failed with the following exceptions...")

            'Something went wrong whilst trying to retrieve the object from the database, set an error response
            Reply.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic", "storedprocedurename=AccountsGet")

            'Output all of the exceptions
            For Each SQLEx As SqlError In ex.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetAccounts", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SQLEx.Procedure, SQLEx.Number, SQLEx.Message))

            Next

            'If we get here, we failed to execute the stored procedure
            Reply.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve child Accounts (Parent Account Id: {0}): {1}", ParentAccountId, ex.StackTrace)

        Finally

            'Must ensure that the datareader is closed
            If Not HelmDataReader Is Nothing Then HelmDataReader.Dispose()

            'IMPORTANT - must remember to close the database connection
            If HelmConn.State = ConnectionState.Open Then

                HelmConn.Close()
                HelmConn.Dispose()

            End If

        End Try

        'Return the reply to the gateway
        Return Reply

    End Function

    ''' <summary>
    ''' Retrieves the details for the Customers of an Account.
    ''' </summary>
    ''' <param name="ParentAccountId">The Account Id we want to retrieve the details for.</param>
    ''' <param name="AccountsRef">Reference to collection of Customer Account objects.</param>
    ''' <returns>Result object.</returns>
    ''' <remarks></remarks>
    Friend Function GetCustomers(ByVal ParentAccountId As Integer, ByRef AccountsRef As AccountCollection) As Result

        'Call the GetAccounts with IsSignUp flag set to false
        Return GetAccounts(ParentAccountId, False, AccountsRef)

    End Function

    ''' <summary>
    ''' Retrieves the details for the Signups of an Account.
    ''' </summary>
    ''' <param name="ParentAccountId">The Account Id we want to retrieve the details for.</param>
    ''' <param name="SignupsRef">Reference to collection of SignUp objects.</param>
    ''' <returns>Result object.</returns>
    ''' <remarks></remarks>
    Friend Function GetSignups(ByVal ParentAccountId As Integer, ByRef SignupsRef As AccountCollection) As Result

        'Call the GetAccounts with IsSignUp flag set to true
        Return GetAccounts(ParentAccountId, True, SignupsRef)

    End Function

#End Region

#Region "GetAccounts2"
    Public Function GetAccounts2(ByVal ParentAccountId As Integer, ByRef AccountsRef As AccountCollection) As Result


        ' This makes the same call as GetCustomers, with IsSignUp False, but it is Public
        ' instead of Friend, so it can be reached from outside this assembly.
        Return GetAccounts(ParentAccountId, False, AccountsRef)


    End Function
#End Region

#Region "GetPackages"

    ''' <summary>
    ''' Retrieves the Packages for an Account.
    ''' </summary>
    ''' <param name="AccountId">The Account Id we want to retrieve the details for.</param>
    ''' <param name="PackagesRef">Reference to collection of Package objects.</param>
    ''' <returns>Result object.</returns>
    ''' <remarks></remarks>
    Friend Function GetPackages(ByVal AccountId As Integer, ByRef PackagesRef As PackageCollection) As Result

        'An instance of a new result object
        Dim Reply As New Result

        'Database connectivity objects
        Dim HelmConn As New SqlConnection
        Dim HelmDataReader As IDataReader = Nothing

        'An instance of an package object
        Dim Package As Package = Nothing

        'Begin by logging the event
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPackages", "Attempting to retrieve an Account's Packages from the database.")

        'Get the database connection
        HelmConn.ConnectionString = HelmData.GetInstance.GetConnStr

        ' Packages are appended to PackagesRef, which must already exist, and existing items
        ' stay. The date columns are tick counts rebuilt as UTC, in the same way as for
        ' Accounts.
        Try

            'Open database connection
            HelmConn.Open()

            'Log the event
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPackages", _
                String.Format("Executing stored procedure PackagesGet with parameters (@AccountId: {0}).", AccountId))

            'Call the stored procedure to get a list of Packages for the given Account
            Dim ReturnValue As Integer = Helm4DB.PackagesGet(HelmConn, AccountId, HelmDataReader)

            'Check the return value from the stored procedure
            If ReturnValue = 0 Then

                'Read the collection of Package objects passed back.
                Do While HelmDataReader.Read()

                    'Create an instance of a Package.
                    Package = New Package( _
                        HelmDataReader.Item("PackageId"), _
                        HelmDataReader.Item("AccountId"), _
                        HelmDataReader.Item("PlanId"), _
                        HelmDataReader.Item("PackageName"), _
                        HelmDataReader.Item("Shared"), _
                        New DateTime(CLng(HelmDataReader.Item("CreationDate")), DateTimeKind.Utc), _
                        New DateTime(CLng(HelmDataReader.Item("LastModifiedDate")), DateTimeKind.Utc))

                    'Add the Package object instance into the collection.
                    PackagesRef.Add(Package)

                Loop

                'Close the data reader out
                HelmDataReader.Close()

                'Log the event
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPackages", _
                    "The stored procedure PackagesGet executed successfully.")

                'set the response to sucess
                Reply.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", "storedprocedurename=PackagesGet")

            End If

        Catch ex As SqlException

            'Log the event
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPackages", _
                "The stored procedure PackagesGet failed with the following exceptions...")

            'Something went wrong whilst trying to retrieve the object from the database, set an error response
            Reply.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic", "storedprocedurename=PackagesGet")

            'Output all of the exceptions
            For Each SQLEx As SqlError In ex.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPackages", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SQLEx.Procedure, SQLEx.Number, SQLEx.Message))

            Next

            'If we get here, we failed to execute the stored procedure
            Reply.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Packages for Account Id: {0}): {1}", AccountId, ex.StackTrace)

        Finally

            'Must ensure that the datareader is closed
            If Not HelmDataReader Is Nothing Then HelmDataReader.Dispose()

            'IMPORTANT - must remember to close the database connection
            If HelmConn.State = ConnectionState.Open Then

                HelmConn.Close()
                HelmConn.Dispose()

            End If

        End Try

        'Return the reply to the gateway
        Return Reply

    End Function

#End Region

#Region "GetDiskspace"

    ''' <summary>
    ''' Retrieves the diskspace that has been used by an Account with the given parameters.
    ''' </summary>
    ''' <param name="StartDate">Start date from which we get information</param>
    ''' <param name="EndDate">End date from which we get information</param>
    ''' <param name="AccountId">AccountId for which we get the information</param>
    ''' <param name="OnlineServiceTypeCode">Online Service type: Email, SMS MMS etc.</param>
    ''' <param name="ProviderTypeCode">Different providers for each online service type</param>
    ''' <param name="DiskspaceDocumentRef">Returns the diskspace that has been used</param>
    ''' <remarks>Result object</remarks>
    Friend Function GetDiskspace(ByVal StartDate As DateTime, ByVal EndDate As DateTime, ByVal AccountId As Integer, _
                               ByVal OnlineServiceTypeCode As Integer, ByVal ProviderTypeCode As Integer, _
                               ByRef DiskspaceDocumentRef As XmlDocument) As Result
        'An instance of a new result object
        Dim Reply As New Result

        'Database connectivity objects
        Dim HelmConn As New SqlConnection
        Dim HelmDataReader As IDataReader = Nothing

        Dim ReturnValue As Integer
        Dim RootElement As XmlElement = Nothing
        Dim NewElement As XmlElement = Nothing
        Dim XMLAttrib As XmlAttribute = Nothing


        'Begin by logging the event
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", "Attempting to retrieve Account Diskspace from the database.")

        'Get the database connection
        HelmConn.ConnectionString = HelmData.GetInstance.GetConnStr

        ' The root element is created before the connection opens, so DiskspaceDocumentRef
        ' must not be Nothing, and the NullReferenceException it would raise is not caught.
        ' StartDate and EndDate are sent to the procedure as ticks, while the debug entry
        ' shows them formatted.
        Try

            'Create a root element
            RootElement = DiskspaceDocumentRef.CreateElement("diskspace")

            'Open database connection
            HelmConn.Open()

            'Log the event
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", _
                String.Format("Executing stored procedure AccountDiskspaceGet with parameters (@StartDate: {0}, @EndDate: {1}, @AccountId: {2}, @OnlineServiceTypeCode: {3}, @ProviderTypeCode: {4}).", StartDate, EndDate, AccountId, OnlineServiceTypeCode, ProviderTypeCode))

            'Call the stored procedure to get an account's diskspace usage between the given StartDate and EndDate
            ReturnValue = Helm4DB.AccountDiskspaceGet(HelmConn, StartDate.Ticks, EndDate.Ticks, AccountId, OnlineServiceTypeCode, ProviderTypeCode, HelmDataReader)

            'Check the return value from the stored procedure
            If ReturnValue = 0 Then

                'Read the value(s) returned 
                Do While HelmDataReader.Read()

                    'Create an element called diskspace_usage with two attribs
                    NewElement = DiskspaceDocumentRef.CreateElement("diskspace_usage")

                    'Retrieval date
                    XMLAttrib = DiskspaceDocumentRef.CreateAttribute("date")
                    ' The date attribute holds the raw tick count, not a formatted date. A
                    ' RetrievalDate of 864000000000 is written as date="864000000000".
                    XMLAttrib.Value = CLng(HelmDataReader.Item("RetrievalDate")).ToString()
                    NewElement.Attributes.Append(XMLAttrib)

                    'BytesUsed
                    XMLAttrib = DiskspaceDocumentRef.CreateAttribute("used_bytes")
                    XMLAttrib.Value = CLng(HelmDataReader.Item("BytesUsed")).ToString()
                    NewElement.Attributes.Append(XMLAttrib)

                    ' Elements follow the order in which the procedure returns rows, and
                    ' nothing is sorted here.
                    RootElement.AppendChild(NewElement)

                Loop

                ' The root is attached only after every row has been read and only on a zero
                ' return, so on failure the document is left as it was. XmlDocument allows a
                ' single root element, so a document that already has one makes this
                ' AppendChild throw InvalidOperationException.
                DiskspaceDocumentRef.AppendChild(RootElement)

                'Close the data reader out
                HelmDataReader.Close()

                'Log the event
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", _
                    "The stored procedure AccountDiskspaceGet executed successfully.")

                'set the response to sucess
                Reply.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", "storedprocedurename=AccountDiskspaceGet")

            End If

        Catch ex As SqlException

            'Log the event
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", _
                "The stored procedure AccountDiskspaceGet failed with the following exceptions...")

            'Something went wrong whilst trying to retrieve the object from the database, set an error response
            Reply.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic", "storedprocedurename=AccountDiskspaceGet")

            'Output all of the exceptions
            For Each SQLEx As SqlError In ex.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SQLEx.Procedure, SQLEx.Number, SQLEx.Message))

            Next

            'If we get here, we failed to execute the stored procedure
            Reply.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve the Diskspace for an Account: {0}", ex.StackTrace)

        Finally

            'Must ensure that the datareader is closed
            If Not HelmDataReader Is Nothing Then HelmDataReader.Dispose()

            'IMPORTANT - must remember to close the database connection
            If HelmConn.State = ConnectionState.Open Then

                HelmConn.Close()
                HelmConn.Dispose()

            End If

        End Try

        'Return the reply to the gateway
        Return Reply

    End Function

#End Region

#Region "GetTotalBandWidth"

    ''' <summary>
    ''' Retrieves the total bandwidth that has been used by an Account in the current calculation period.
    ''' </summary>
    ''' <param name="AccountId">AccountId for which we get the information</param>
    ''' <param name="CalculationMode">Which bytes (in, out or both) are counted</param>
    ''' <returns>Total bandwidth used</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetTotalBandWidth(ByVal AccountId As Integer, ByVal CalculationMode As BandwidthBytesInOutEnum) As Long

        ' If the setting holds a value that matches neither case, StartDate keeps its default
        ' of DateTime.MinValue and 0 is sent as the start tick. The default passed to the
        ' setting lookup is CStr of an enum member, which gives the member's number as text.
        Dim StartDate As DateTime
        ' After a SqlException the errors are logged and the exception is thrown again, since
        ' 0 is the value for an account with no traffic in the period. Unlike the other
        ' methods, this one has no Result to carry the error.
        Dim TotalBandwidth As Long

        'Database connectivity objects
        Dim HelmCommand As IDbCommand
        ' This method is Shared, so it can be called without GetInstance, and it opens its own
        ' connection.
        Dim HelmConn As New SqlConnection
        HelmCommand = Nothing

        ' EndDate is today's local date plus 863990000000 ticks. At 10,000,000 ticks per
        ' second that is 86,399 seconds, so the period ends at 23:59:59, one second before
        ' midnight. DateTime.Now is local time, while the other dates in this class are built
        ' as UTC.
        Dim EndDate As DateTime
        Dim ReturnValue As Integer

        'The period ends at 23:59:59 today
        EndDate = DateTime.Now.Date.Add(New TimeSpan(863990000000L))

        'Begin by logging the event
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetTotalBandWidth", "Attempting to retrieve total Account Bandwidth usage from the database.")

        'Work out the start of the period from the system setting
        Select Case CType(SystemSetting.GetConfigurationSetting("system", "BandwidthCalculation", CStr(BandwidthCalculationEnum.Rolling30Days)), BandwidthCalculationEnum)

            Case BandwidthCalculationEnum.Rolling30Days

                ' The rolling window goes back exactly 30 days from EndDate and keeps its time
                ' of day. With EndDate at 23:59:59 on the 31st, StartDate is 23:59:59 on the
                ' 1st, so almost all of the 1st falls outside the range.
                StartDate = EndDate.AddDays(-30)

            Case BandwidthCalculationEnum.CalendarMonth

                ' The calendar month starts at midnight on the first of EndDate's month. With
                ' EndDate at 23:59:59 on the 15th, the range covers 14 days, 23 hours, 59
                ' minutes and 59 seconds. On the 1st it covers just under one day.
                StartDate = New DateTime(EndDate.Year, EndDate.Month, 1, 0, 0, 0)

        End Select

        'Get the database connection
        HelmConn.ConnectionString = HelmData.GetInstance.GetConnStr

        ' CByte throws OverflowException for a CalculationMode outside 0 to 255. Only
        ' SqlException is handled in this block, so that exception and any other type leave
        ' the method unhandled.
        Try

            'Open database connection
            HelmConn.Open()

            'Log the event
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetTotalBandWidth", _
                String.Format("Executing stored procedure AccountTotalBandwidthGet with parameters : (@AccountId: {0}, @CalculationMode: {1}, @StartDate: {2}, @EndDate: {3}).", AccountId, CalculationMode, StartDate.Ticks, EndDate.Ticks))

            'Call the stored procedure to get the total bandwidth of the account
            HelmCommand = Helm4DB.AccountTotalBandwidthGet(HelmConn, AccountId, CByte(CalculationMode), StartDate.Ticks, EndDate.Ticks)

            ' ExecuteScalar returns the first column of the first row. No row gives Nothing,
            ' which Convert.ToInt64 turns into 0. A DBNull value throws InvalidCastException,
            ' which the SqlException handler below does not catch.
            TotalBandwidth = Convert.ToInt64(HelmCommand.ExecuteScalar())

            ' The return parameter is filled only once the command has finished, so it must be
            ' read after ExecuteScalar. The name "@return" has to match the parameter set up
            ' by Helm4DB.AccountTotalBandwidthGet. A non-zero value only skips the success
            ' log, and the total read above is returned either way.
            ReturnValue = Convert.ToInt32(CType(HelmCommand.Parameters("@return"), SqlParameter).Value)

            'Check the return value from the stored procedure
            If ReturnValue = 0 Then

                'Log the event
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetTotalBandWidth", _
                    "The stored procedure AccountTotalBandwidthGet executed successfully.")

            End If

        Catch ex As SqlException

            'Log the event
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetTotalBandWidth", _
                "The stored procedure AccountTotalBandwidthGet failed with the following exceptions...")

            'Output all of the exceptions
            For Each SQLEx As SqlError In ex.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetTotalBandWidth", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SQLEx.Procedure, SQLEx.Number, SQLEx.Message))

            Next

            Throw

        Finally

            'IMPORTANT - must remember to close the database connection
            If HelmConn.State = ConnectionState.Open Then

                HelmConn.Close()
                HelmConn.Dispose()

            End If

        End Try

        'Return the total bandwidth
        Return TotalBandwidth

    End Function

#End Region

#Region "GetBandWidth"

    ''' <summary>
    ''' Retrieves the bandwidth (BytesIn, BytesOut) that has been used by an AccountID with given parameters.
    ''' </summary>
    ''' <param name="StartDate">Start date from which we get information</param>
    ''' <param name="EndDate">End date from which we get information</param>
    ''' <param name="AccountId">AccountId for which we get the information</param>
    ''' <param name="OnlineServiceTypeCode">Online Service type: Email, SMS MMS etc.</param>
    ''' <param name="ProviderTypeCode">Different providers for each online service type</param>
    ''' <param name="BandWidthDocumentRef">Returns the bandwidth that has been used</param>
    ''' <remarks>Result object</remarks>
    Friend Function GetBandWidth(ByVal StartDate As DateTime, ByVal EndDate As DateTime, ByVal AccountId As Integer, _
                               ByVal OnlineServiceTypeCode As Integer, ByVal ProviderTypeCode As Integer, _
                               ByRef BandWidthDocumentRef As XmlDocument) As Result
        'An instance of a new result object
        Dim Reply As New Result

        'Database connectivity objects
        Dim HelmConn As New SqlConnection
        Dim HelmDataReader As IDataReader = Nothing

        Dim ReturnValue As Integer
        Dim RootElement As XmlElement = Nothing
        Dim NewElement As XmlElement = Nothing
        Dim XMLAttrib As XmlAttribute = Nothing


        'Begin by logging the event
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", "Attempting to retrieve Account Bandwidth from the database.")

        'Get the database connection
        HelmConn.ConnectionString = HelmData.GetInstance.GetConnStr

        ' The same XML rules as in GetDiskspace apply. BandWidthDocumentRef must exist and
        ' must not yet hold a root, and the "bandwidths" root is attached only after a zero
        ' return.
        Try

            'Create a root element
            RootElement = BandWidthDocumentRef.CreateElement("bandwidths")

            'Open database connection
            HelmConn.Open()

            'Log the event
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", _
                String.Format("Executing stored procedure AccountBandwidthGet with parameters (@StartDate: {0}, @EndDate: {1}, @AccountId: {2}, @OnlineServiceTypeCode: {3} @ProviderTypeCode: {4}).", StartDate, EndDate, AccountId, OnlineServiceTypeCode, ProviderTypeCode))

            'Call the stored procedure to get a account's DataUsage between the given StartDate and EndDate
            ReturnValue = Helm4DB.AccountBandwidthGet(HelmConn, StartDate.Ticks, EndDate.Ticks, AccountId, OnlineServiceTypeCode, ProviderTypeCode, HelmDataReader)

            'Check the return value from the stored procedure
            If ReturnValue = 0 Then

                'Read the value(s) returned 
                Do While HelmDataReader.Read()

                    'Create an element called bandwidth with three attribs
                    NewElement = BandWidthDocumentRef.CreateElement("bandwidth")

                    'Retrieval date
                    XMLAttrib = BandWidthDocumentRef.CreateAttribute("date")
                    ' As for disk space, the date attribute is the raw tick count. The
                    ' bytes_in and bytes_out attributes are whole byte counts written as plain
                    ' integers.
                    XMLAttrib.Value = CLng(HelmDataReader.Item("RetrievalDate")).ToString()
                    NewElement.Attributes.Append(XMLAttrib)

                    'BytesIn
                    XMLAttrib = BandWidthDocumentRef.CreateAttribute("bytes_in")
                    XMLAttrib.Value = CLng(HelmDataReader.Item("BytesIn")).ToString()
                    NewElement.Attributes.Append(XMLAttrib)

                    'BytesOut
                    XMLAttrib = BandWidthDocumentRef.CreateAttribute("bytes_out")
                    XMLAttrib.Value = CLng(HelmDataReader.Item("BytesOut")).ToString()
                    NewElement.Attributes.Append(XMLAttrib)

                    RootElement.AppendChild(NewElement)

                Loop

                BandWidthDocumentRef.AppendChild(RootElement)

                'Close the data reader out
                HelmDataReader.Close()

                'Log the event
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", _
                    "The stored procedure AccountBandwidthGet executed successfully.")

                'set the response to sucess
                Reply.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", "storedprocedurename=AccountBandwidthGet")

            End If

        Catch ex As SqlException

            'Log the event
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", _
                "The stored procedure AccountBandwidthGet failed with the following exceptions...")

            'Something went wrong whilst trying to retrieve the object from the database, set an error response
            Reply.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic", "storedprocedurename=AccountBandwidthGet")

            'Output all of the exceptions
            For Each SQLEx As SqlError In ex.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SQLEx.Procedure, SQLEx.Number, SQLEx.Message))

            Next

            'If we get here, we failed to execute the stored procedure
            Reply.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve the Bandwidth for an Account: {0}", ex.StackTrace)

        Finally

            'Must ensure that the datareader is closed
            If Not HelmDataReader Is Nothing Then HelmDataReader.Dispose()

            'IMPORTANT - must remember to close the database connection
            If HelmConn.State = ConnectionState.Open Then

                HelmConn.Close()
                HelmConn.Dispose()

            End If

        End Try

        'Return the reply to the gateway
        Return Reply

    End Function

#End Region

#Region "Save"

    ''' <summary>
    ''' Saves the details of an Account.
    ''' </summary>
    ''' <param name="AccountRef">An instance of an Account object to save.</param>
    ''' <returns>Result object.</returns>
    ''' <remarks></remarks>
    Friend Function Save(ByRef AccountRef As Account) As Result

        ' Save calls AccountAdd for a new Account, AccountUpdate for one that is only dirty,
        ' and nothing when neither flag is set. In that last case no procedure runs, and Reply
        ' is returned without SetResponse having been called.
        Dim ReturnValue As Integer
        ' AccountAdd hands the new identity back through this variable. It reaches the caller
        ' only through Reply.SetInteger, because this method never assigns it to
        ' AccountRef.AccountId.
        Dim NewIdentity As Integer
        Dim RowStamp As Integer

        'An instance of a new result object
        Dim Reply As New Result

        'Database connectivity objects
        Dim HelmConn As New SqlConnection

        'Create a string builder for log entries
        Dim LogParams As New Text.StringBuilder

        'Define an Account's role.
        Dim RoleId As Integer
        Dim ParentAccountId As Integer

        'Log that we are attempting to save a Account object
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save Account data to the database.")

        'Default ParentAccountId to a non existent accountId - this value will be checked by the stored procedures
        If AccountRef.Parent Is Nothing Then

            ' The same number is used for a missing role below, so keep the two values in
            ' step.
            ParentAccountId = Structures.VoidValue.VoidInteger

        Else

            ' The parent id comes from the Parent object, which Create sets through SetParent.
            ' The parent id given to the Account constructor is not what is sent here.
            ParentAccountId = AccountRef.Parent.AccountId

        End If

        'Default RoleId to a non existent accountRoleId - this value will be checked by the stored procedures
        If AccountRef.Role Is Nothing Then

            RoleId = Structures.VoidValue.VoidInteger

        Else

            ' The role id is taken from the Role object rather than from the id the Account
            ' was constructed with.
            RoleId = AccountRef.Role.AccountRoleId

        End If

        'Check whether the Account is new, thereforce does not exist in the database
        If AccountRef.IsNew Then

            'Update the database with a new Account object
            HelmConn.ConnectionString = HelmData.GetInstance.GetConnStr

            ' IsNew and IsDirty are cleared only when AccountAdd returns 0. After a non-zero
            ' return or a SqlException both flags stay set, so the next Save tries AccountAdd
            ' again.
            Try

                ' LogParams only feeds the debug entry and is never sent to the database. A
                ' parameter added to AccountAdd has to be added in both places for the log to
                ' stay accurate.
                With LogParams

                    .AppendFormat("(@ParentAccountId: {0}, @AccountName: {1}, ", _
                        ParentAccountId, AccountRef.Name)
                    .AppendFormat("@AccountStatus: {0}, @AccountRoleId: {1}, ", _
                        AccountRef.Status, RoleId)
                    .AppendFormat("@EmailAddress: {0}, @CompanyName: {1}, ", _
                        AccountRef.EmailAddress, AccountRef.CompanyName)
                    .AppendFormat("@AddressLine1: {0}, @AddressLine2: {1}, ", _
                        AccountRef.AddressLine1, AccountRef.AddressLine2)
                    .AppendFormat("@AddressLine3: {0}, @Town: {1} ", _
                        AccountRef.AddressLine3, AccountRef.Town)
                    .AppendFormat("@CountyCode: {0}, @CountryCode: {1}, ", _
                        AccountRef.CountyCode, AccountRef.CountryCode)
                    .AppendFormat("@IsSignUp: {0}, ", _
                        AccountRef.IsSignUp)
                    .AppendFormat("@Postcode: {0}, @CreationDate: {1})", _
                        AccountRef.Postcode, AccountRef.CreationDateUTC.Ticks)


                End With

                'Open the database connection
                HelmConn.Open()

                'Log that we are going to call the stored procedure
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                    String.Format("Executing stored procedure AccountAdd with parameters {0}.", LogParams.ToString))

                'Save the details of the account
                ReturnValue = Helm4DB.AccountAdd(HelmConn, ParentAccountId, AccountRef.Name, AccountRef.Status, RoleId, _
                    AccountRef.EmailAddress, AccountRef.CompanyName, AccountRef.AddressLine1, AccountRef.AddressLine2, _
                    AccountRef.AddressLine3, AccountRef.Town, AccountRef.CountyCode, AccountRef.CountryCode, AccountRef.Postcode, _
                    AccountRef.IsSignUp, AccountRef.CreationDateUTC.Ticks, NewIdentity, RowStamp)

                'Check the return value
                If ReturnValue = 0 Then

                    'Log that the call was successful
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                        "The stored procedure AccountAdd executed successfully.")

                    'Reply with success
                    Reply.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountAdd")

                    'Set the identity value returned
                    Reply.SetInteger(NewIdentity)

                    'Indicate that the Account is no longer new
                    AccountRef.IsNew = False

                    'Indicate that the object has been saved and is not dirty
                    AccountRef.IsDirty = False

                End If

            Catch ex As SqlException

                'Log that the call failed
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                    "The stored procedure AccountAdd failed with the following exceptions...")

                'Must handle any errors here
                Reply.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountAdd")

                'Output all of the exceptions to the log
                For Each SQLEx As SqlError In ex.Errors

                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                        String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SQLEx.Procedure, SQLEx.Number, SQLEx.Message))

                Next

                Reply.AdvancedErrors = String.Format("An exception occurred while attempting to add an Account: {0}", ex.StackTrace)

            Finally

                'IMPORTANT - must remember to close the database connection
                If HelmConn.State = ConnectionState.Open Then

                    HelmConn.Close()
                    HelmConn.Dispose()

                End If

            End Try

            'Check whether the object has been modified
        ElseIf AccountRef.IsDirty Then

            'Update the database with the modified Account object
            HelmConn.ConnectionString = HelmData.GetInstance.GetConnStr

            ' AccountUpdate receives LastModifiedDateUTC exactly as the Account holds it,
            ' because this method does not stamp a new time. Any refresh of that value has to
            ' happen before Save is called.
            Try

                ' Only one branch of Save runs per call, so LogParams is still empty here.
                With LogParams

                    .AppendFormat("(@ParentAccountId: {0}, @AccountId: {1}, ", _
                        ParentAccountId, AccountRef.AccountId)
                    .AppendFormat("@AccountName: {0} @AccountStatus: {1}, @AccountRoleId: {2}, ", _
                        AccountRef.Name, AccountRef.Status, RoleId)
                    .AppendFormat("@EmailAddress: {0}, @CompanyName: {1}, ", _
                        AccountRef.EmailAddress, AccountRef.CompanyName)
                    .AppendFormat("@AddressLine1: {0}, @AddressLine2: {1}, ", _
                        AccountRef.AddressLine1, AccountRef.AddressLine2)
                    .AppendFormat("@AddressLine3: {0}, @Town: {1} ", _
                        AccountRef.AddressLine3, AccountRef.Town)
                    .AppendFormat("@CountyCode: {0}, @CountryCode: {1}, ", _
                        AccountRef.CountyCode, AccountRef.CountryCode)
                    .AppendFormat("@IsSignUp: {0}, ", _
                        AccountRef.IsSignUp)
                    .AppendFormat("@Postcode: {0}, @LastModifiedDate: {1})", _
                        AccountRef.Postcode, AccountRef.LastModifiedDateUTC.Ticks)

                End With

                'Open the database connection
                HelmConn.Open()

                'Log that we are going to call the stored procedure
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                    String.Format("Executing stored procedure AccountUpdate with parameters {0}.", LogParams.ToString))

                'Update the details of the account
                ReturnValue = Helm4DB.AccountUpdate(HelmConn, ParentAccountId, AccountRef.AccountId, AccountRef.Name, AccountRef.Status, _
                    RoleId, AccountRef.EmailAddress, AccountRef.CompanyName, AccountRef.AddressLine1, AccountRef.AddressLine2, _
                    AccountRef.AddressLine3, AccountRef.Town, AccountRef.CountyCode, AccountRef.CountryCode, AccountRef.Postcode, _
                    AccountRef.IsSignUp, AccountRef.LastModifiedDateUTC.Ticks, RowStamp)

                'Check the return value
                If ReturnValue = 0 Then

                    'Log that the call was successful
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                        "The stored procedure AccountUpdate executed successfully.")

                    'Reply with success
                    Reply.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountUpdate")

                    'Set the identity value returned
                    Reply.SetInteger(AccountRef.AccountId)

                    'Indicate that the Account is no longer new
                    AccountRef.IsNew = False

                    'Indicate that the object has been saved and is not dirty
                    AccountRef.IsDirty = False

                End If

            Catch ex As SqlException

                'Log that the call failed
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                    "The stored procedure AccountUpdate failed with the following exceptions...")

                'Must handle any errors here
                Reply.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountUpdate")

                'Output all of the exceptions to the log
                For Each SQLEx As SqlError In ex.Errors

                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                        String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SQLEx.Procedure, SQLEx.Number, SQLEx.Message))

                Next

                ' After an update failure IsDirty stays set, so a later Save sends
                ' AccountUpdate again.
                Reply.AdvancedErrors = String.Format("An exception occurred while attempting to update an Account: {0}", ex.StackTrace)

            Finally

                'IMPORTANT - must remember to close the database connection
                If HelmConn.State = ConnectionState.Open Then

                    HelmConn.Close()
                    HelmConn.Dispose()

                End If

            End Try

        End If

        'Return the reply to the gateway
        Return Reply

    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Deletes the details of an Account.
    ''' </summary>
    ''' <param name="AccountRef">An instance of an Account object to delete.</param>
    ''' <returns>Result object.</returns>
    ''' <remarks></remarks>
    Friend Function Delete(ByRef AccountRef As Account) As Result

        Dim RowStamp As Integer

        'An instance of a new result object
        Dim Reply As New Result

        'Database connectivity objects
        Dim HelmConn As New SqlConnection

        'Begin by logging the event
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete an Account from the database.")

        'Get the database connection
        HelmConn.ConnectionString = HelmData.GetInstance.GetConnStr

        ' Only AccountId is sent to AccountDelete. The Account object's fields and its IsNew
        ' and IsDirty flags are not changed here. On success the same id is echoed back
        ' through Reply.SetInteger.
        Try

            'Open database connection
            HelmConn.Open()

            'Log the event
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                String.Format("Executing stored procedure AccountDelete with parameters (@AccountId: {0}).", AccountRef.AccountId))

            'Call the stored procedure to delete an Account
            Dim ReturnValue As Integer = Helm4DB.AccountDelete(HelmConn, AccountRef.AccountId, RowStamp)

            'Check the return value from the stored procedure
            If ReturnValue = 0 Then


                'Log the event
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                    "The stored procedure AccountDelete executed successfully.")

                'set the response to sucess
                Reply.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", "storedprocedurename=AccountDelete")

                'Set the identity value returned
                Reply.SetInteger(AccountRef.AccountId)

            End If

        Catch ex As SqlException

            'Log the event
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                "The stored procedure AccountDelete failed with the following exceptions...")

            'Something went wrong whilst trying to delete the object from the database, set an error response
            Reply.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic", "storedprocedurename=AccountDelete")

            'Output all of the exceptions
            For Each SQLEx As SqlError In ex.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SQLEx.Procedure, SQLEx.Number, SQLEx.Message))

            Next

            'If we get here, we failed to execute the stored procedure
            Reply.AdvancedErrors = String.Format("An exception occurred while attempting to delete an Account: {0}", ex.StackTrace)

        Finally

            'IMPORTANT - must remember to close the database connection
            If HelmConn.State = ConnectionState.Open Then

                HelmConn.Close()
                HelmConn.Dispose()

            End If

        End Try

        'Return the reply to the gateway
        Return Reply

    End Function

#End Region

#End Region

End Class
