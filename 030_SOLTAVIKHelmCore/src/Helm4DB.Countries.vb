Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Base

Partial Public NotInheritable Class Helm4DB
#Region "Private Constants"

#End Region

#Region "Method 'CheckOnlineServiceExists()'"

#Region "CheckOnlineServiceExists() methods definitions"
   ''' <summary>
   ''' Verifica esistenza della coppia: Name, OnlineServiceTypeCode
   ''' </summary>
   ''' <param name="Connection">Connessione al database</param>
   ''' <param name="Name_param">Nome del servizio</param>
   ''' <param name="OnlineServiceTypeCode_param">Codice univoco identificativo il servizio</param>
   ''' <param name="IsFound_param">Valore che specifica se esiste o meno il servizio ricercato</param>
   ''' <param name="RecordsAffected">Numero di record interessati dalla chiamata allo storeprocedure "CheckOnlineServiceExists"</param>
   ''' <returns>Ritorna codice di esito</returns>
   Public Shared Function CheckOnlineServiceExists( _
        ByRef Connection As SqlConnection, _
        ByVal Name_param As String, _
        ByVal OnlineServiceTypeCode_param As Int32, _
        ByRef IsFound_param As Boolean, _
        ByRef RecordsAffected As Int32 _
    ) As Int32

      ' The connection must already be open. None of these methods opens, closes or replaces it,
      ' even though it is passed ByRef. A SqlConnection is not thread-safe, so concurrent callers
      ' of these Shared methods need separate connections. The same command, parameter and cleanup
      ' pattern repeats in every method below.
      Dim cmd As New SqlCommand
      cmd.Connection = Connection
      cmd.CommandTimeout = COMMAND_TIMEOUT
      cmd.CommandText = "CheckOnlineServiceExists"
      cmd.CommandType = CommandType.StoredProcedure

      ' A Nothing string leaves the parameter value unset, so SQL Server treats @Name as not
      ' supplied and fails unless the procedure declares a default. Only DBNull.Value sends SQL
      ' NULL. No size is given, so the length sent is taken from the string itself.
      cmd.Parameters.Add("@Name", SqlDbType.NVarChar).value = Name_param
      cmd.Parameters("@Name").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).value = OnlineServiceTypeCode_param
      cmd.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@IsFound", SqlDbType.Bit).value = IsFound_param
      cmd.Parameters("@IsFound").Direction = ParameterDirection.InputOutput
      ' A SQL Server procedure returns an int, and one that ends without an explicit RETURN yields
      ' 0. A ReturnValue parameter is matched by its direction, so the name @return is only a
      ' label.
      cmd.Parameters.Add("@return", SqlDbType.Int)
      cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

      ' ExecuteNonQuery counts only rows touched by INSERT, UPDATE and DELETE inside the
      ' procedure. A check that only selects, or one running with NOCOUNT ON, yields -1 here. If
      ' execution throws, the exception reaches the caller and RecordsAffected and IsFound_param
      ' keep their incoming values.
      RecordsAffected = cmd.ExecuteNonQuery()
      ' @IsFound is InputOutput, so if the procedure never assigns it, the caller's incoming value
      ' comes back unchanged. If the procedure sets it to NULL, the DBNull value cannot convert to
      ' Boolean and this assignment throws.
      IsFound_param = cmd.Parameters("@IsFound").Value
      Dim theReturnValue As Int32 = cmd.Parameters("@return").Value

      If Not cmd Is Nothing Then
         cmd.Parameters.Clear()
         cmd.Dispose()
      End If

      Return theReturnValue
   End Function

#End Region
#End Region

#Region "Method 'CheckProviderExists()'"

#Region "CheckProviderExists() methods definitions"
   ''' <summary>
   ''' Verifica esistenza del managed provider
   ''' </summary>
   ''' <param name="Connection">Connessione al database</param>
   ''' <param name="ProviderGuid_param">Identificativo del provider</param>
   ''' <param name="IsFound_param">Valore che specifica se esiste o meno il managed provider ricercato</param>
   ''' <param name="RecordsAffected">Numero di record interessati dalla chiamata allo storeprocedure "CheckProviderExists"</param>
   ''' <returns>Ritorna codice di esito</returns>
   Public Shared Function CheckProviderExists( _
        ByRef Connection As SqlConnection, _
        ByVal ProviderGuid_param As System.Guid, _
        ByRef IsFound_param As Boolean, _
        ByRef RecordsAffected As Int32 _
    ) As Int32

      ' Looks up a managed provider by its Guid and reports the result through IsFound_param. The
      ' procedure's return code comes back separately.
      Dim cmd As New SqlCommand
      cmd.Connection = Connection
      cmd.CommandTimeout = COMMAND_TIMEOUT
      cmd.CommandText = "CheckProviderExists"
      cmd.CommandType = CommandType.StoredProcedure

      ' Guid maps to UniqueIdentifier, and a Guid value is always sent as a value, never as SQL
      ' NULL.
      cmd.Parameters.Add("@ProviderGuid", SqlDbType.UniqueIdentifier).value = ProviderGuid_param
      cmd.Parameters("@ProviderGuid").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@IsFound", SqlDbType.Bit).value = IsFound_param
      cmd.Parameters("@IsFound").Direction = ParameterDirection.InputOutput
      cmd.Parameters.Add("@return", SqlDbType.Int)
      cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

      RecordsAffected = cmd.ExecuteNonQuery()
      ' The same InputOutput rule applies: an unassigned @IsFound echoes the caller's value, and a
      ' NULL makes this line throw.
      IsFound_param = cmd.Parameters("@IsFound").Value
      Dim theReturnValue As Int32 = cmd.Parameters("@return").Value

      If Not cmd Is Nothing Then
         cmd.Parameters.Clear()
         cmd.Dispose()
      End If

      Return theReturnValue
   End Function

#End Region
#End Region

#Region "Method 'CheckSubDomainExists()'"

#Region "CheckSubDomainExists() methods definitions"
   ''' <summary>
   ''' Verifica esistenza del sotto dominio specificato
   ''' </summary>
   ''' <param name="Connection">Connessione al database</param>
   ''' <param name="OnlineServiceId_param">Identificativo del servizio di dominio al quale appartiene il sotto dominio</param>
   ''' <param name="Name_param">Nome del sotto dominio</param>
   ''' <param name="IsFound_param">Valore che specifica se esiste o meno il sotto dominio ricercato</param>
   ''' <param name="RecordsAffected">Numero di record interessati dalla chiamata allo storeprocedure "CheckSubDomainExists"</param>
   ''' <returns>Ritorna codice di esito</returns>
   Public Shared Function CheckSubDomainExists( _
        ByRef Connection As SqlConnection, _
        ByVal OnlineServiceId_param As Int32, _
        ByVal Name_param As String, _
        ByRef IsFound_param As Boolean, _
        ByRef RecordsAffected As Int32 _
    ) As Int32

      ' Checks for a subdomain name within one domain service, identified by
      ' OnlineServiceId_param. The caller chooses this overload by supplying the id.
      Dim cmd As New SqlCommand
      cmd.Connection = Connection
      cmd.CommandTimeout = COMMAND_TIMEOUT
      cmd.CommandText = "CheckSubDomainExists"
      cmd.CommandType = CommandType.StoredProcedure

      cmd.Parameters.Add("@OnlineServiceId", SqlDbType.Int).value = OnlineServiceId_param
      cmd.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@Name", SqlDbType.NVarChar).value = Name_param
      cmd.Parameters("@Name").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@IsFound", SqlDbType.Bit).value = IsFound_param
      cmd.Parameters("@IsFound").Direction = ParameterDirection.InputOutput
      cmd.Parameters.Add("@return", SqlDbType.Int)
      cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

      RecordsAffected = cmd.ExecuteNonQuery()
      IsFound_param = cmd.Parameters("@IsFound").Value
      Dim theReturnValue As Int32 = cmd.Parameters("@return").Value

      If Not cmd Is Nothing Then
         cmd.Parameters.Clear()
         cmd.Dispose()
      End If

      Return theReturnValue
   End Function

   ''' <summary>
   ''' Verifica esistenza del sotto dominio specificato
   ''' </summary>
   ''' <param name="Connection">Connessione al database</param>
   ''' <param name="Name_param">Nome del sotto dominio</param>
   ''' <param name="IsFound_param">Valore che specifica se esiste o meno il sotto dominio ricercato</param>
   ''' <param name="RecordsAffected">Numero di record interessati dalla chiamata allo storeprocedure "CheckSubDomainExists2"</param>
   ''' <returns>Ritorna codice di esito</returns>
   Public Shared Function CheckSubDomainExists( _
        ByRef Connection As SqlConnection, _
        ByVal Name_param As String, _
        ByRef IsFound_param As Boolean, _
        ByRef RecordsAffected As Int32 _
    ) As Int32

      ' This overload takes no service id and calls a separate procedure, CheckSubDomainExists2.
      ' The lookup there receives only the subdomain name.
      Dim cmd As New SqlCommand
      cmd.Connection = Connection
      cmd.CommandTimeout = COMMAND_TIMEOUT
      cmd.CommandText = "CheckSubDomainExists2"
      cmd.CommandType = CommandType.StoredProcedure

      cmd.Parameters.Add("@Name", SqlDbType.NVarChar).value = Name_param
      cmd.Parameters("@Name").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@IsFound", SqlDbType.Bit).value = IsFound_param
      cmd.Parameters("@IsFound").Direction = ParameterDirection.InputOutput
      cmd.Parameters.Add("@return", SqlDbType.Int)
      cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

      RecordsAffected = cmd.ExecuteNonQuery()
      IsFound_param = cmd.Parameters("@IsFound").Value
      Dim theReturnValue As Int32 = cmd.Parameters("@return").Value

      If Not cmd Is Nothing Then
         cmd.Parameters.Clear()
         cmd.Dispose()
      End If

      Return theReturnValue
   End Function
#End Region
#End Region

#Region "Method 'CheckTargetLoginMode()'"

#Region "CheckTargetLoginMode() methods definitions"
   ''' <summary>
   ''' Verifica se il TargetLoginMode settato nel servizio di autenticazione e' abilitato all'utilizzo
   ''' </summary>
   ''' <param name="Connection">Connessione al database</param>
   ''' <param name="TargetMode_param">modalita di targetizzazione</param>
   ''' <param name="IsOk_param">Valore che specifica se il targetLoginMode e' abilitato o meno all'uso</param>
   ''' <param name="RecordsAffected">Numero di record interessati dalla chiamata allo storeprocedure "CheckTargetLoginMode"</param>
   ''' <returns>Ritorna codice di esito</returns>
   Public Shared Function CheckTargetLoginMode( _
        ByRef Connection As SqlConnection, _
        ByVal TargetMode_param As Byte, _
        ByRef IsOk_param As Boolean, _
        ByRef RecordsAffected As Int32 _
    ) As Int32

      ' Asks whether a target login mode is enabled. The answer comes back through IsOk_param and
      ' the outcome code through the return value.
      Dim cmd As New SqlCommand
      cmd.Connection = Connection
      cmd.CommandTimeout = COMMAND_TIMEOUT
      cmd.CommandText = "CheckTargetLoginMode"
      cmd.CommandType = CommandType.StoredProcedure

      ' Byte maps exactly onto TinyInt, so both sides share the range 0 to 255 and the value
      ' cannot overflow the parameter.
      cmd.Parameters.Add("@TargetMode", SqlDbType.TinyInt).value = TargetMode_param
      cmd.Parameters("@TargetMode").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@IsOk", SqlDbType.Bit).value = IsOk_param
      cmd.Parameters("@IsOk").Direction = ParameterDirection.InputOutput
      cmd.Parameters.Add("@return", SqlDbType.Int)
      cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

      RecordsAffected = cmd.ExecuteNonQuery()
      ' @IsOk follows the same InputOutput rule as @IsFound: an unassigned value echoes the
      ' caller's input, and NULL cannot convert to Boolean.
      IsOk_param = cmd.Parameters("@IsOk").Value
      Dim theReturnValue As Int32 = cmd.Parameters("@return").Value

      If Not cmd Is Nothing Then
         cmd.Parameters.Clear()
         cmd.Dispose()
      End If

      Return theReturnValue
   End Function
#End Region
#End Region

#Region "Method 'ConfigurationSettingAdd()'"

#Region "ConfigurationSettingAdd() methods definitions"
   ''' <summary>
   ''' Allocazione di un nuovo record nella tabella Configuration
   ''' </summary>
   ''' <param name="Connection">Connessione al database</param>
   ''' <param name="Category_param">Categoria di appartenenza della configurazione</param>
   ''' <param name="SettingName_param">Nome della configurazione</param>
   ''' <param name="SettingValue_param">Valore della configurazione e/o XML di configurazione complessa</param>
   ''' <param name="RecordsAffected">Numero di record interessati dalla chiamata allo storeprocedure "ConfigurationSettingAdd"</param>
   ''' <returns>Ritorna codice di esito</returns>
   Public Shared Function ConfigurationSettingAdd( _
        ByRef Connection As SqlConnection, _
        ByVal Category_param As String, _
        ByVal SettingName_param As String, _
        ByVal SettingValue_param As String, _
        ByRef RecordsAffected As Int32 _
    ) As Int32

      ' Adds one Category/SettingName pair with its value. A clash with an existing pair is
      ' decided by the procedure and reported through the return code or a SqlException.
      Dim cmd As New SqlCommand
      cmd.Connection = Connection
      cmd.CommandTimeout = COMMAND_TIMEOUT
      cmd.CommandText = "ConfigurationSettingAdd"
      cmd.CommandType = CommandType.StoredProcedure

      cmd.Parameters.Add("@Category", SqlDbType.NVarChar).value = Category_param
      cmd.Parameters("@Category").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@SettingName", SqlDbType.NVarChar).value = SettingName_param
      cmd.Parameters("@SettingName").Direction = ParameterDirection.Input
      ' @SettingValue is sent as non-Unicode VarChar, while @Category and @SettingName are
      ' NVarChar. The value is converted to the database code page, and characters that page
      ' cannot hold are not kept.
      cmd.Parameters.Add("@SettingValue", SqlDbType.VarChar).value = SettingValue_param
      cmd.Parameters("@SettingValue").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@return", SqlDbType.Int)
      cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

      RecordsAffected = cmd.ExecuteNonQuery()
      Dim theReturnValue As Int32 = cmd.Parameters("@return").Value

      If Not cmd Is Nothing Then
         cmd.Parameters.Clear()
         cmd.Dispose()
      End If

      Return theReturnValue
   End Function
#End Region
#End Region

#Region "Method 'ConfigurationSettingDelete()'"

#Region "ConfigurationSettingDelete() methods definitions"
   ''' <summary>
   ''' Cancellazione di un record dalla tabella Configuration
   ''' </summary>
   ''' <param name="Connection">Connessione al database</param>
   ''' <param name="Category_param">Categoria di appartenenza della configurazione</param>
   ''' <param name="SettingName_param">Nome della configurazione</param>
   ''' <param name="RecordsAffected">Numero di record interessati dalla chiamata allo storeprocedure "ConfigurationSettingDelete"</param>
   ''' <returns>Ritorna codice di esito</returns>
   Public Shared Function ConfigurationSettingDelete( _
        ByRef Connection As SqlConnection, _
        ByVal Category_param As String, _
        ByVal SettingName_param As String, _
        ByRef RecordsAffected As Int32 _
    ) As Int32

      ' Deletes the setting named by the Category/SettingName pair. RecordsAffected shows how many
      ' rows the procedure's DELETE removed, 0 when none matched, unless NOCOUNT is on.
      Dim cmd As New SqlCommand
      cmd.Connection = Connection
      cmd.CommandTimeout = COMMAND_TIMEOUT
      cmd.CommandText = "ConfigurationSettingDelete"
      cmd.CommandType = CommandType.StoredProcedure

      cmd.Parameters.Add("@Category", SqlDbType.NVarChar).value = Category_param
      cmd.Parameters("@Category").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@SettingName", SqlDbType.NVarChar).value = SettingName_param
      cmd.Parameters("@SettingName").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@return", SqlDbType.Int)
      cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

      RecordsAffected = cmd.ExecuteNonQuery()
      Dim theReturnValue As Int32 = cmd.Parameters("@return").Value

      If Not cmd Is Nothing Then
         cmd.Parameters.Clear()
         cmd.Dispose()
      End If

      Return theReturnValue
   End Function
#End Region
#End Region

#Region "Method 'ConfigurationSettingGet()'"

#Region "ConfigurationSettingGet() methods definitions"
   ''' <summary>
   ''' Ritorna valore di un record della tabella Configuration
   ''' </summary>
   ''' <param name="Connection">Connessione al database</param>
   ''' <param name="Category_param">Categoria di appartenenza della configurazione</param>
   ''' <param name="SettingName_param">Nome della configurazione</param>
   ''' <param name="dr">DataReader contenente i dati della tabella Configuration</param>
   ''' <returns>Ritorna codice di esito</returns>
   Public Shared Function ConfigurationSettingGet( _
        ByRef Connection As SqlConnection, _
        ByVal Category_param As String, _
        ByVal SettingName_param As String, _
        ByRef dr As IDataReader _
    ) As Int32

      ' Returns the setting row through dr rather than as a scalar, so the caller reads the value
      ' from the reader.
      Dim cmd As New SqlCommand
      cmd.Connection = Connection
      cmd.CommandTimeout = COMMAND_TIMEOUT
      cmd.CommandText = "ConfigurationSettingGet"
      cmd.CommandType = CommandType.StoredProcedure

      cmd.Parameters.Add("@Category", SqlDbType.NVarChar).value = Category_param
      cmd.Parameters("@Category").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@SettingName", SqlDbType.NVarChar).value = SettingName_param
      cmd.Parameters("@SettingName").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@return", SqlDbType.Int)
      cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

      ' The rows are loaded into memory and the database reader is closed here, so the return code
      ' is available. The caller owns the reader returned in dr and should close it.
      ' CommandBehavior.Default means closing the reader leaves the connection open.
      dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
      Dim theReturnValue As Int32 = cmd.Parameters("@return").Value

      If Not cmd Is Nothing Then
         cmd.Parameters.Clear()
         cmd.Dispose()
      End If

      Return theReturnValue
   End Function
#End Region
#End Region

#Region "Method 'ConfigurationSettingUpdate()'"

#Region "ConfigurationSettingUpdate() methods definitions"
   ''' <summary>
   ''' Aggiornamento di un record nella tabella Configuration
   ''' </summary>
   ''' <param name="Connection">Connessione al database</param>
   ''' <param name="Category_param">Categoria di appartenenza della configurazione</param>
   ''' <param name="SettingName_param">Nome della configurazione</param>
   ''' <param name="SettingValue_param">Valore della configurazione e/o XML di configurazione complessa</param>
   ''' <param name="RecordsAffected">Numero di record interessati dalla chiamata allo storeprocedure "ConfigurationSettingUpdate"</param>
   ''' <returns>Ritorna codice di esito</returns>
   Public Shared Function ConfigurationSettingUpdate( _
        ByRef Connection As SqlConnection, _
        ByVal Category_param As String, _
        ByVal SettingName_param As String, _
        ByVal SettingValue_param As String, _
        ByRef RecordsAffected As Int32 _
    ) As Int32

      ' Updates the value of an existing Category/SettingName pair. Whether a missing pair counts
      ' as an error is decided by the procedure and seen in the return code or RecordsAffected.
      Dim cmd As New SqlCommand
      cmd.Connection = Connection
      cmd.CommandTimeout = COMMAND_TIMEOUT
      cmd.CommandText = "ConfigurationSettingUpdate"
      cmd.CommandType = CommandType.StoredProcedure

      cmd.Parameters.Add("@Category", SqlDbType.NVarChar).value = Category_param
      cmd.Parameters("@Category").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@SettingName", SqlDbType.NVarChar).value = SettingName_param
      cmd.Parameters("@SettingName").Direction = ParameterDirection.Input
      ' As in ConfigurationSettingAdd, the value is sent as non-Unicode VarChar while the category
      ' and name are NVarChar.
      cmd.Parameters.Add("@SettingValue", SqlDbType.VarChar).value = SettingValue_param
      cmd.Parameters("@SettingValue").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@return", SqlDbType.Int)
      cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

      RecordsAffected = cmd.ExecuteNonQuery()
      Dim theReturnValue As Int32 = cmd.Parameters("@return").Value

      If Not cmd Is Nothing Then
         cmd.Parameters.Clear()
         cmd.Dispose()
      End If

      Return theReturnValue
   End Function
#End Region
#End Region

#Region "Method 'CountiesGet()'"

#Region "CountiesGet() methods definitions"
   ''' <summary>
   ''' Recupera la lista delle contee
   ''' </summary>
   ''' <param name="Connection">Connessione al database</param>
   ''' <param name="CountryCode_param">Codice della nazione</param>
   ''' <param name="dr">DataReader da riempire con i dati delle contee</param>
   ''' <returns>Ritorna codice di esito</returns>
   Public Shared Function CountiesGet( _
        ByRef Connection As SqlConnection, _
        ByVal CountryCode_param As String, _
        ByRef dr As IDataReader _
    ) As Int32

      ' Lists the counties of one country through dr, keyed by the fixed-length country code.
      Dim cmd As New SqlCommand
      cmd.Connection = Connection
      cmd.CommandTimeout = COMMAND_TIMEOUT
      cmd.CommandText = "CountiesGet"
      cmd.CommandType = CommandType.StoredProcedure

      ' Char is fixed-length. With no size given, the length sent is the length of the code string
      ' passed in.
      cmd.Parameters.Add("@CountryCode", SqlDbType.Char).value = CountryCode_param
      cmd.Parameters("@CountryCode").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@return", SqlDbType.Int)
      cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

      ' The caller owns the in-memory reader returned in dr and should close it.
      dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
      Dim theReturnValue As Int32 = cmd.Parameters("@return").Value

      If Not cmd Is Nothing Then
         cmd.Parameters.Clear()
         cmd.Dispose()
      End If

      Return theReturnValue
   End Function
#End Region
#End Region

#Region "Method 'CountriesGet()'"

#Region "CountriesGet() methods definitions"
   ''' <summary>
   ''' Recupera la lista delle nazioni
   ''' </summary>
   ''' <param name="Connection">Connessione al database</param>
   ''' <param name="dr">DataReader da riempire con i dati delle nazioni</param>
   ''' <returns>Ritorna codice di esito</returns>
   Public Shared Function CountriesGet( _
        ByRef Connection As SqlConnection, _
        ByRef dr As IDataReader _
    ) As Int32

      ' Lists all countries through dr. The only parameter is the return value.
      Dim cmd As New SqlCommand
      cmd.Connection = Connection
      cmd.CommandTimeout = COMMAND_TIMEOUT
      cmd.CommandText = "CountriesGet"
      cmd.CommandType = CommandType.StoredProcedure

      cmd.Parameters.Add("@return", SqlDbType.Int)
      cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

      ' The caller owns the in-memory reader returned in dr and should close it.
      dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
      Dim theReturnValue As Int32 = cmd.Parameters("@return").Value

      If Not cmd Is Nothing Then
         cmd.Parameters.Clear()
         cmd.Dispose()
      End If

      Return theReturnValue
   End Function
#End Region
#End Region

#Region "Method 'CountryGet()'"

#Region "CountryGet() methods definitions"
   ''' <summary>
   ''' Recupera dati nazione
   ''' </summary>
   ''' <param name="Connection">Connessione al database</param>
   ''' <param name="CountryCode_param">Codice della nazione</param>
   ''' <param name="dr">DataReader da riempire con i dati della nazione</param>
   ''' <returns>Ritorna codice di esito</returns>
   Public Shared Function CountryGet( _
        ByRef Connection As SqlConnection, _
        ByVal CountryCode_param As String, _
        ByRef dr As IDataReader _
    ) As Int32

      ' Reads one country by its code through dr. An unknown code appears as a reader with no rows
      ' or as a procedure return code.
      Dim cmd As New SqlCommand
      cmd.Connection = Connection
      cmd.CommandTimeout = COMMAND_TIMEOUT
      cmd.CommandText = "CountryGet"
      cmd.CommandType = CommandType.StoredProcedure

      cmd.Parameters.Add("@CountryCode", SqlDbType.Char).value = CountryCode_param
      cmd.Parameters("@CountryCode").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@return", SqlDbType.Int)
      cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

      ' The caller owns the in-memory reader returned in dr and should close it.
      dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
      Dim theReturnValue As Int32 = cmd.Parameters("@return").Value

      If Not cmd Is Nothing Then
         cmd.Parameters.Clear()
         cmd.Dispose()
      End If

      Return theReturnValue
   End Function
#End Region
#End Region

#Region "Method 'CountyAdd()'"

#Region "CountyAdd() methods definitions"
   ''' <summary>
   ''' Effettua inserimento di una contea
   ''' </summary>
   ''' <param name="Connection">Connessione al database</param>
   ''' <param name="CountyCode_param">Codice della contea</param>
   ''' <param name="CountryCode_param">Codice della nazione</param>
   ''' <param name="Name_param">Nome della contea</param>
   ''' <param name="CreationDate_param">Data di creazione della contea</param>
   ''' <param name="RecordsAffected">Numero di record interessati dalla chiamata allo storeprocedure "CountyAdd"</param>
   ''' <returns>Ritorna codice di esito</returns>
   Public Shared Function CountyAdd( _
        ByRef Connection As SqlConnection, _
        ByVal CountyCode_param As String, _
        ByVal CountryCode_param As String, _
        ByVal Name_param As String, _
        ByVal CreationDate_param As Long, _
        ByRef RecordsAffected As Int32 _
    ) As Int32

      ' A county is identified by the CountyCode/CountryCode pair, and that pair is passed on
      ' every county method below.
      Dim cmd As New SqlCommand
      cmd.Connection = Connection
      cmd.CommandTimeout = COMMAND_TIMEOUT
      cmd.CommandText = "CountyAdd"
      cmd.CommandType = CommandType.StoredProcedure

      cmd.Parameters.Add("@CountyCode", SqlDbType.VarChar).value = CountyCode_param
      cmd.Parameters("@CountyCode").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@CountryCode", SqlDbType.Char).value = CountryCode_param
      cmd.Parameters("@CountryCode").Direction = ParameterDirection.Input
      ' The county name is sent as non-Unicode VarChar, so characters outside the database code
      ' page are not kept.
      cmd.Parameters.Add("@Name", SqlDbType.VarChar).value = Name_param
      cmd.Parameters("@Name").Direction = ParameterDirection.Input
      ' The creation date is passed as a 64-bit integer, not a DateTime. The producer of the Long
      ' and the procedure must agree on its unit.
      cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).value = CreationDate_param
      cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@return", SqlDbType.Int)
      cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

      RecordsAffected = cmd.ExecuteNonQuery()
      Dim theReturnValue As Int32 = cmd.Parameters("@return").Value

      If Not cmd Is Nothing Then
         cmd.Parameters.Clear()
         cmd.Dispose()
      End If

      Return theReturnValue
   End Function
#End Region
#End Region

#Region "Method 'CountyDelete()'"

#Region "CountyDelete() methods definitions"
   ''' <summary>
   ''' Effettua la cancellazione di una contea
   ''' </summary>
   ''' <param name="Connection">Connessione al database</param>
   ''' <param name="CountyCode_param">Codice della contea</param>
   ''' <param name="CountryCode_param">Codice della nazione</param>
   ''' <param name="RecordsAffected">Numero di record interessati dalla chiamata allo storeprocedure "CountyDelete"</param>
   ''' <returns>Ritorna codice di esito</returns>
   Public Shared Function CountyDelete( _
        ByRef Connection As SqlConnection, _
        ByVal CountyCode_param As String, _
        ByVal CountryCode_param As String, _
        ByRef RecordsAffected As Int32 _
    ) As Int32

      ' Deletes the county identified by the CountyCode/CountryCode pair. RecordsAffected is 0
      ' when no row matched, unless the procedure runs with NOCOUNT on.
      Dim cmd As New SqlCommand
      cmd.Connection = Connection
      cmd.CommandTimeout = COMMAND_TIMEOUT
      cmd.CommandText = "CountyDelete"
      cmd.CommandType = CommandType.StoredProcedure

      cmd.Parameters.Add("@CountyCode", SqlDbType.VarChar).value = CountyCode_param
      cmd.Parameters("@CountyCode").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@CountryCode", SqlDbType.Char).value = CountryCode_param
      cmd.Parameters("@CountryCode").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@return", SqlDbType.Int)
      cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

      RecordsAffected = cmd.ExecuteNonQuery()
      Dim theReturnValue As Int32 = cmd.Parameters("@return").Value

      If Not cmd Is Nothing Then
         cmd.Parameters.Clear()
         cmd.Dispose()
      End If

      Return theReturnValue
   End Function
#End Region
#End Region

#Region "Method 'CountyGet()'"

#Region "CountyGet() methods definitions"
   ''' <summary>
   ''' Recupera dati contea
   ''' </summary>
   ''' <param name="Connection">Connessione al database</param>
   ''' <param name="CountyCode_param">Codice della contea</param>
   ''' <param name="CountryCode_param">Codice della nazione</param>
   ''' <param name="dr">DataReader da riempire con i dati della contea</param>
   ''' <returns>Ritorna codice di esito</returns>
   Public Shared Function CountyGet( _
        ByRef Connection As SqlConnection, _
        ByVal CountyCode_param As String, _
        ByVal CountryCode_param As String, _
        ByRef dr As IDataReader _
    ) As Int32

      ' Reads one county by the CountyCode/CountryCode pair through dr.
      Dim cmd As New SqlCommand
      cmd.Connection = Connection
      cmd.CommandTimeout = COMMAND_TIMEOUT
      cmd.CommandText = "CountyGet"
      cmd.CommandType = CommandType.StoredProcedure

      cmd.Parameters.Add("@CountyCode", SqlDbType.VarChar).value = CountyCode_param
      cmd.Parameters("@CountyCode").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@CountryCode", SqlDbType.Char).value = CountryCode_param
      cmd.Parameters("@CountryCode").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@return", SqlDbType.Int)
      cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

      ' The caller owns this reader and must close it.
      dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
      Dim theReturnValue As Int32 = cmd.Parameters("@return").Value

      If Not cmd Is Nothing Then
         cmd.Parameters.Clear()
         cmd.Dispose()
      End If

      Return theReturnValue
   End Function
#End Region
#End Region

#Region "Method 'CountyUpdate()'"

#Region "CountyUpdate() methods definitions"
   ''' <summary>
   ''' Effettua l'aggiornamento di una contea
   ''' </summary>
   ''' <param name="Connection">Connessione al database</param>
   ''' <param name="CountyCode_param">Codice della contea</param>
   ''' <param name="CountryCode_param">Codice della nazione</param>
   ''' <param name="Name_param">Nome della contea</param>
   ''' <param name="LastModifiedDate_param">Data di ultima modifica operata sulla contea</param>
   ''' <param name="RecordsAffected">Numero di record interessati dalla chiamata allo storeprocedure "CountyUpdate"</param>
   ''' <returns>Ritorna codice di esito</returns>
   Public Shared Function CountyUpdate( _
        ByRef Connection As SqlConnection, _
        ByVal CountyCode_param As String, _
        ByVal CountryCode_param As String, _
        ByVal Name_param As String, _
        ByVal LastModifiedDate_param As Long, _
        ByRef RecordsAffected As Int32 _
    ) As Int32

      ' Updates the name and modification date of the county identified by the
      ' CountyCode/CountryCode pair.
      Dim cmd As New SqlCommand
      cmd.Connection = Connection
      cmd.CommandTimeout = COMMAND_TIMEOUT
      cmd.CommandText = "CountyUpdate"
      cmd.CommandType = CommandType.StoredProcedure

      cmd.Parameters.Add("@CountyCode", SqlDbType.VarChar).value = CountyCode_param
      cmd.Parameters("@CountyCode").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@CountryCode", SqlDbType.Char).value = CountryCode_param
      cmd.Parameters("@CountryCode").Direction = ParameterDirection.Input
      ' The name is sent as non-Unicode VarChar, the same as in CountyAdd.
      cmd.Parameters.Add("@Name", SqlDbType.VarChar).value = Name_param
      cmd.Parameters("@Name").Direction = ParameterDirection.Input
      ' The modification date is passed as a 64-bit integer, like the creation date in CountyAdd,
      ' so the same unit must be used for both.
      cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).value = LastModifiedDate_param
      cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@return", SqlDbType.Int)
      cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

      RecordsAffected = cmd.ExecuteNonQuery()
      Dim theReturnValue As Int32 = cmd.Parameters("@return").Value

      If Not cmd Is Nothing Then
         cmd.Parameters.Clear()
         cmd.Dispose()
      End If

      Return theReturnValue
   End Function
#End Region
#End Region

#Region "Method 'DefaultReceivePropertiesDelete()'"

#Region "DefaultReceivePropertiesDelete() methods definitions"
   ''' <summary>
   ''' Elimina tutte le proprietà di un account associate ad uno specifico protocollo
   ''' </summary>
   ''' <param name="Connection">Connessione al database</param>
   ''' <param name="PluginGuid_param">Codice univoco identificativo il protocollo com'è registrato sul registry di sistema</param>
   ''' <param name="AccountId_param">Codice identificativo dell'account al quale si riferiscono le proprietà che si vogliono eliminare</param>
   ''' <param name="RecordsAffected">Numero di record interessati dalla chiamata allo storeprocedure "DefaultReceivePropertiesDelete"</param>
   ''' <returns>Ritorna codice di esito</returns>
   Public Shared Function DefaultReceivePropertiesDelete( _
        ByRef Connection As SqlConnection, _
        ByVal PluginGuid_param As System.Guid, _
        ByVal AccountId_param As Int32, _
        ByRef RecordsAffected As Int32 _
    ) As Int32

      ' Removes every property of one account for one plugin. RecordsAffected gives the number
      ' removed, 0 when none existed, unless NOCOUNT is on.
      Dim cmd As New SqlCommand
      cmd.Connection = Connection
      cmd.CommandTimeout = COMMAND_TIMEOUT
      cmd.CommandText = "DefaultReceivePropertiesDelete"
      cmd.CommandType = CommandType.StoredProcedure

      cmd.Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).value = PluginGuid_param
      cmd.Parameters("@PluginGuid").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@AccountId", SqlDbType.Int).value = AccountId_param
      cmd.Parameters("@AccountId").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@return", SqlDbType.Int)
      cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

      RecordsAffected = cmd.ExecuteNonQuery()
      Dim theReturnValue As Int32 = cmd.Parameters("@return").Value

      If Not cmd Is Nothing Then
         cmd.Parameters.Clear()
         cmd.Dispose()
      End If

      Return theReturnValue
   End Function
#End Region
#End Region

#Region "Method 'DefaultReceivePropertiesGet()'"

#Region "DefaultReceivePropertiesGet() methods definitions"
   ''' <summary>
   ''' Recupera tutte le proprietà relative ad un account associate ad uno specifico protocollo
   ''' </summary>
   ''' <param name="Connection">Connessione al database</param>
   ''' <param name="PluginGuid_param">Codice univoco identificativo il protocollo com'è registrato sul registry di sistema</param>
   ''' <param name="AccountId_param">Codice identificativo dell'account al quale si riferiscono le proprietà che si vogliono recuperare</param>
   ''' <param name="dr">Riferimento ad un oggetto IDataReader da riempire con le proprietà richieste</param>
   ''' <returns>Ritorna codice di esito</returns>
   Public Shared Function DefaultReceivePropertiesGet( _
        ByRef Connection As SqlConnection, _
        ByVal PluginGuid_param As System.Guid, _
        ByVal AccountId_param As Int32, _
        ByRef dr As IDataReader _
    ) As Int32

      ' Returns every property of one account for one plugin through dr. The PluginGuid/AccountId
      ' pair scopes the rows.
      Dim cmd As New SqlCommand
      cmd.Connection = Connection
      cmd.CommandTimeout = COMMAND_TIMEOUT
      cmd.CommandText = "DefaultReceivePropertiesGet"
      cmd.CommandType = CommandType.StoredProcedure

      cmd.Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).value = PluginGuid_param
      cmd.Parameters("@PluginGuid").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@AccountId", SqlDbType.Int).value = AccountId_param
      cmd.Parameters("@AccountId").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@return", SqlDbType.Int)
      cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

      ' The caller owns the in-memory reader returned in dr and should close it.
      dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
      Dim theReturnValue As Int32 = cmd.Parameters("@return").Value

      If Not cmd Is Nothing Then
         cmd.Parameters.Clear()
         cmd.Dispose()
      End If

      Return theReturnValue
   End Function
#End Region
#End Region

#Region "Method 'DefaultReceivePropertyAdd()'"

#Region "DefaultReceivePropertyAdd() methods definitions"
   ''' <summary>
   ''' Registra una proprietà per un account associata ad uno specifico protocollo
   ''' </summary>
   ''' <param name="Connection">Connessione al database</param>
   ''' <param name="PropertyName_param">Nome della proprietà</param>
   ''' <param name="PluginGuid_param">Codice univoco identificativo il protocollo com'è registrato sul registry di sistema</param>
   ''' <param name="AccountId_param">Codice identificativo dell'account al quale si riferisce la proprietà</param>
   ''' <param name="Value_param">Valore da assegnare alla proprietà</param>
   ''' <param name="CreationDate_param">Data di creazione della proprietà</param>
   ''' <param name="RecordsAffected">Numero di record interessati dalla chiamata allo storeprocedure "DefaultReceivePropertyAdd"</param>
   ''' <returns>Ritorna codice di esito</returns>
   Public Shared Function DefaultReceivePropertyAdd( _
        ByRef Connection As SqlConnection, _
        ByVal PropertyName_param As String, _
        ByVal PluginGuid_param As System.Guid, _
        ByVal AccountId_param As Int32, _
        ByVal Value_param As String, _
        ByVal CreationDate_param As Long, _
        ByRef RecordsAffected As Int32 _
    ) As Int32

      ' Adds one property for the PluginGuid/AccountId pair. The creation date is passed as a
      ' 64-bit integer, as in CountyAdd.
      Dim cmd As New SqlCommand
      cmd.Connection = Connection
      cmd.CommandTimeout = COMMAND_TIMEOUT
      cmd.CommandText = "DefaultReceivePropertyAdd"
      cmd.CommandType = CommandType.StoredProcedure

      ' @PropertyName is VarChar here and in DefaultReceivePropertyGet and
      ' DefaultReceivePropertyDelete, so names are sent the same way on every path.
      cmd.Parameters.Add("@PropertyName", SqlDbType.VarChar).value = PropertyName_param
      cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).value = PluginGuid_param
      cmd.Parameters("@PluginGuid").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@AccountId", SqlDbType.Int).value = AccountId_param
      cmd.Parameters("@AccountId").Direction = ParameterDirection.Input
      ' The property value is NVarChar and keeps Unicode text, while @PropertyName is non-Unicode
      ' VarChar.
      cmd.Parameters.Add("@Value", SqlDbType.NVarChar).value = Value_param
      cmd.Parameters("@Value").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).value = CreationDate_param
      cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@return", SqlDbType.Int)
      cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

      RecordsAffected = cmd.ExecuteNonQuery()
      Dim theReturnValue As Int32 = cmd.Parameters("@return").Value

      If Not cmd Is Nothing Then
         cmd.Parameters.Clear()
         cmd.Dispose()
      End If

      Return theReturnValue
   End Function
#End Region
#End Region

#Region "Method 'DefaultReceivePropertyDelete()'"

#Region "DefaultReceivePropertyDelete() methods definitions"
   ''' <summary>
   ''' Elimina la proprietà relativa ad un account associata ad uno specifico protocollo
   ''' </summary>
   ''' <param name="Connection">Connessione al database</param>
   ''' <param name="PropertyName_param">Nome della proprietà</param>
   ''' <param name="PluginGuid_param">Codice univoco identificativo il protocollo com'è registrato sul registry di sistema</param>
   ''' <param name="AccountId_param">Codice identificativo dell'account al quale si riferisce la proprietà che si vuole rimuovere</param>
   ''' <param name="RecordsAffected">Numero di record interessati dalla chiamata allo storeprocedure "DefaultReceivePropertyDelete"</param>
   ''' <returns>Ritorna codice di esito</returns>
   Public Shared Function DefaultReceivePropertyDelete( _
        ByRef Connection As SqlConnection, _
        ByVal PropertyName_param As String, _
        ByVal PluginGuid_param As System.Guid, _
        ByVal AccountId_param As Int32, _
        ByRef RecordsAffected As Int32 _
    ) As Int32

      ' Removes a single property, identified by PropertyName, PluginGuid and AccountId together.
      Dim cmd As New SqlCommand
      cmd.Connection = Connection
      cmd.CommandTimeout = COMMAND_TIMEOUT
      cmd.CommandText = "DefaultReceivePropertyDelete"
      cmd.CommandType = CommandType.StoredProcedure

      cmd.Parameters.Add("@PropertyName", SqlDbType.VarChar).value = PropertyName_param
      cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).value = PluginGuid_param
      cmd.Parameters("@PluginGuid").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@AccountId", SqlDbType.Int).value = AccountId_param
      cmd.Parameters("@AccountId").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@return", SqlDbType.Int)
      cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

      RecordsAffected = cmd.ExecuteNonQuery()
      Dim theReturnValue As Int32 = cmd.Parameters("@return").Value

      If Not cmd Is Nothing Then
         cmd.Parameters.Clear()
         cmd.Dispose()
      End If

      Return theReturnValue
   End Function
#End Region
#End Region

#Region "Method 'DefaultReceivePropertyGet()'"

#Region "DefaultReceivePropertyGet() methods definitions"
   ''' <summary>
   ''' Recupera proprietà relativa ad un account associata ad uno specifico protocollo
   ''' </summary>
   ''' <param name="Connection">Connessione al database</param>
   ''' <param name="PropertyName_param">Nome della proprietà</param>
   ''' <param name="PluginGuid_param">Codice univoco identificativo il protocollo com'è registrato sul registry di sistema</param>
   ''' <param name="AccountId_param">Codice identificativo dell'account al quale si riferisce la proprietà da recuperare</param>
   ''' <param name="dr">Riferimento ad un oggetto IDataReader da riempire con la proprietà richiesta</param>
   ''' <returns>Ritorna codice di esito</returns>
   Public Shared Function DefaultReceivePropertyGet( _
        ByRef Connection As SqlConnection, _
        ByVal PropertyName_param As String, _
        ByVal PluginGuid_param As System.Guid, _
        ByVal AccountId_param As Int32, _
        ByRef dr As IDataReader _
    ) As Int32

      ' Reads a single property, identified by PropertyName, PluginGuid and AccountId together,
      ' through dr.
      Dim cmd As New SqlCommand
      cmd.Connection = Connection
      cmd.CommandTimeout = COMMAND_TIMEOUT
      cmd.CommandText = "DefaultReceivePropertyGet"
      cmd.CommandType = CommandType.StoredProcedure

      cmd.Parameters.Add("@PropertyName", SqlDbType.VarChar).value = PropertyName_param
      cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).value = PluginGuid_param
      cmd.Parameters("@PluginGuid").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@AccountId", SqlDbType.Int).value = AccountId_param
      cmd.Parameters("@AccountId").Direction = ParameterDirection.Input
      cmd.Parameters.Add("@return", SqlDbType.Int)
      cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

      ' The caller owns this reader and must close it.
      dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
      Dim theReturnValue As Int32 = cmd.Parameters("@return").Value

      If Not cmd Is Nothing Then
         cmd.Parameters.Clear()
         cmd.Dispose()
      End If

      Return theReturnValue
   End Function
#End Region
#End Region

End Class
