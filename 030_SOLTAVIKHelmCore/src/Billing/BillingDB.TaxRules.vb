Imports System.Data.SqlClient

Namespace Billing
    Partial Friend NotInheritable Class BillingDB

        ' =============================================================================================
        '
        '   SETTING Stored Procedure Calls
        '
        ' =============================================================================================

        Friend Shared Function Billing_SettingUpdate( _
                ByRef Connection As SqlConnection, _
                ByVal AccountId_param As Int32, _
                ByVal Name_param As String, _
                ByVal Value_param As String, _
                ByVal LastModifiedDate_param As Int64, _
                ByRef RecordsAffected As Int32) As Int32

            ' Create the command
            Dim Cmd As New SqlCommand()
            ' Writes one named setting value for an account through Billing_SettingUpdate. The
            ' function returns the procedure's own return code, and the row count comes back
            ' through RecordsAffected. The connection must already be open, or execution throws
            ' InvalidOperationException.
            With Cmd

                ' Set the command type
                .Connection = Connection
                ' The command text must match the stored procedure name exactly. With
                ' CommandType.StoredProcedure, SqlClient binds parameters by name, so the order
                ' they are added in below does not matter.
                .CommandText = "Billing_SettingUpdate"
                .CommandType = CommandType.StoredProcedure

                ' Add the parameters
                .Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
                .Parameters("@AccountId").Direction = ParameterDirection.Input
                ' No size is given, so SqlClient sizes the NVarChar parameter from the string's
                ' length. A Nothing string counts as an omitted parameter, so the procedure either
                ' uses its default or fails. Sending NULL needs DBNull.Value.
                .Parameters.Add("@Name", SqlDbType.NVarChar).Value = Name_param
                .Parameters("@Name").Direction = ParameterDirection.Input
                ' The value follows the same sizing and Nothing rules as the name above.
                .Parameters.Add("@Value", SqlDbType.NVarChar).Value = Value_param
                .Parameters("@Value").Direction = ParameterDirection.Input
                ' The date travels as a plain 64-bit integer. This layer does no conversion, so
                ' the caller and the procedure must agree on how it is encoded.
                .Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
                .Parameters("@LastModifiedDate").Direction = ParameterDirection.Input
                ' A ReturnValue parameter is the only way to read the procedure's RETURN code. Its
                ' name is only a client-side key and is never sent as a procedure argument.
                .Parameters.Add("@return", SqlDbType.Int)
                .Parameters("@return").Direction = ParameterDirection.ReturnValue

                ' Execute
                RecordsAffected = .ExecuteNonQuery()

                ' Retrieve parameter output values
                Billing_SettingUpdate = CInt(.Parameters.Item("@return").Value)

            End With

            ' Clean up
            If Cmd IsNot Nothing Then
                ' Every parameter value has already been read out above. After Clear the
                ' collection is empty, and a lookup such as Parameters("@return") would throw.
                Cmd.Parameters.Clear()
                Cmd.Dispose()
            End If

        End Function

        ' =============================================================================================
        '
        '   TAX BAND Stored Procedure Calls
        '
        ' =============================================================================================

        ''' <summary>
        ''' Get all the accounts for a given tax band.
        ''' </summary>
        ''' <param name="Connection">A valid database connection.</param>
        ''' <param name="TaxBandId_param">A TaxBandId.</param>
        ''' <param name="dr">On completion, this will contain the result rows.</param>
        ''' <returns>An integer (see stored procedure).</returns>
        Friend Shared Function Billing_TaxBandAccountsGet( _
                ByRef Connection As SqlConnection, _
                ByVal TaxBandId_param As Int32, _
                ByRef dr As IDataReader) As Int32

            ' Create the command object
            Dim Cmd As New SqlCommand()
            ' Opens a reader over the accounts attached to one tax band. The caller owns dr and
            ' must close it.
            With Cmd

                ' Set the command type
                .Connection = Connection
                .CommandText = "Billing_TaxBandAccountsGet"
                ' CommandBehavior.Default means closing dr leaves the connection open. Closing the
                ' connection stays with whoever opened it.
                .CommandType = CommandType.StoredProcedure

                ' Add the parameters
                .Parameters.Add("@TaxBandId", SqlDbType.Int).Value = TaxBandId_param
                .Parameters("@TaxBandId").Direction = ParameterDirection.Input
                .Parameters.Add("@return", SqlDbType.Int)
                .Parameters("@return").Direction = ParameterDirection.ReturnValue

                ' Execute the command
                dr = Helm4DB.BufferReader(.ExecuteReader(CommandBehavior.Default))

                ' Retrieve parameter output values
                Billing_TaxBandAccountsGet = CInt(.Parameters.Item("@return").Value)

            End With

            ' Clean up
            If Cmd IsNot Nothing Then
                ' Disposing the command here does not close dr, which stays readable after this
                ' function returns.
                Cmd.Parameters.Clear()
                Cmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Adds a new tax band to the database.
        ''' </summary>
        ''' <param name="Connection">A valid database connection.</param>
        ''' <param name="AccountId_param">An account Id.</param>
        ''' <param name="Name_param">The name of the Tax Band.</param>
        ''' <param name="Percentage_param">The percentage of tax applied under this band.</param>
        ''' <param name="CreationDate_param">Creation date.</param>
        ''' <param name="TaxBandId_param">On completion, this will contain the new Tax Band Id</param>
        ''' <param name="RecordsAffected">On completion, this will contain the number of 
        ''' records added (should be one).</param>
        ''' <returns>An integer (see stored procedure for details).</returns>
        Friend Shared Function Billing_TaxBandAdd( _
                ByRef Connection As SqlConnection, _
                ByVal AccountId_param As Int32, _
                ByVal Name_param As String, _
                ByVal Percentage_param As Decimal, _
                ByVal CreationDate_param As Int64, _
                ByRef TaxBandId_param As Int32, _
                ByRef RecordsAffected As Int32) As Int32

            ' Create the command object
            Dim Cmd As New SqlCommand()
            ' Inserts a tax band for an account and hands back its new Id through TaxBandId_param.
            ' The function's own result is the procedure's return code.
            With Cmd

                ' Set the command type
                .Connection = Connection
                .CommandText = "Billing_TaxBandAdd"
                .CommandType = CommandType.StoredProcedure

                ' Add the parameters
                .Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
                .Parameters("@AccountId").Direction = ParameterDirection.Input
                ' The band name goes as VarChar, not NVarChar, so characters outside the database
                ' code page may not be stored as given.
                .Parameters.Add("@Name", SqlDbType.VarChar).Value = Name_param
                .Parameters("@Name").Direction = ParameterDirection.Input
                ' No precision or scale is set, so SqlClient takes them from the value itself. The
                ' procedure's declared type then decides how many places are kept: a type with two
                ' places stores 17.555 as 17.56.
                .Parameters.Add("@Percentage", SqlDbType.Decimal).Value = Percentage_param
                .Parameters("@Percentage").Direction = ParameterDirection.Input
                .Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
                .Parameters("@CreationDate").Direction = ParameterDirection.Input
                ' InputOutput also sends the caller's current value in. Whatever the procedure
                ' leaves in @TaxBandId is copied back into TaxBandId_param, and a NULL left there
                ' makes CInt throw InvalidCastException.
                .Parameters.Add("@TaxBandId", SqlDbType.Int).Value = TaxBandId_param
                .Parameters("@TaxBandId").Direction = ParameterDirection.InputOutput
                .Parameters.Add("@return", SqlDbType.Int)
                .Parameters("@return").Direction = ParameterDirection.ReturnValue

                ' Execute
                RecordsAffected = .ExecuteNonQuery()

                ' Retrieve parameter output values
                TaxBandId_param = CInt(.Parameters.Item("@TaxBandId").Value)
                Billing_TaxBandAdd = CInt(.Parameters.Item("@return").Value)

            End With

            ' Clean up
            If Cmd IsNot Nothing Then
                ' Clear runs only after both the output Id and the return code have been read.
                ' Moving it earlier would lose them.
                Cmd.Parameters.Clear()
                Cmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Delete a tax band from the database.
        ''' </summary>
        ''' <param name="Connection">A valid database connection.</param>
        ''' <param name="TaxBandId_param">The Id of the tax band to be deleted.</param>
        ''' <param name="RecordsAffected">On completion, this will contain the number of 
        ''' records affected (should be one).</param>
        ''' <returns>An integer (see stored procedure).</returns>
        Friend Shared Function Billing_TaxBandDelete( _
                ByRef Connection As SqlConnection, _
                ByVal TaxBandId_param As Int32, _
                ByRef RecordsAffected As Int32) As Int32

            ' Create the command object
            Dim Cmd As New SqlCommand
            ' Deletes one tax band by Id. RecordsAffected is whatever ExecuteNonQuery reports: the
            ' total rows changed by the procedure's INSERT, UPDATE and DELETE statements, or -1 if
            ' the procedure sets NOCOUNT ON. Callers cannot assume it is exactly one.
            With Cmd

                ' Set the command type
                .Connection = Connection
                .CommandText = "Billing_TaxBandDelete"
                .CommandType = CommandType.StoredProcedure

                ' Add the parameters
                .Parameters.Add("@TaxBandId", SqlDbType.Int).Value = TaxBandId_param
                .Parameters("@TaxBandId").Direction = ParameterDirection.Input
                .Parameters.Add("@return", SqlDbType.Int)
                .Parameters("@return").Direction = ParameterDirection.ReturnValue

                ' Execute
                RecordsAffected = .ExecuteNonQuery()

                ' Retrieve parameter output values
                Billing_TaxBandDelete = CInt(.Parameters.Item("@return").Value)

            End With

            ' Clean up
            If Cmd IsNot Nothing Then
                Cmd.Parameters.Clear()
                Cmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Grabs data for a Tax Band.
        ''' </summary>
        ''' <param name="Connection">A valid database connection.</param>
        ''' <param name="TaxBandId_param">The Id of the tax band to be grabbed.</param>
        ''' <param name="dr">On completion, this will contain the tax band data.</param>
        ''' <returns>An integer (see stored procedure).</returns>
        Friend Shared Function Billing_TaxBandGet( _
                ByRef Connection As SqlConnection, _
                ByVal TaxBandId_param As Int32, _
                ByRef dr As IDataReader) As Int32

            ' Create the command object
            Dim Cmd As New SqlCommand()
            ' Opens a reader over one tax band's data. The caller reads it with dr.Read() and must
            ' close it.
            With Cmd

                ' Set the command type
                .Connection = Connection
                ' With no matching Id, the caller finds out from dr.Read() returning False, not
                ' from an exception here.
                .CommandText = "Billing_TaxBandGet"
                .CommandType = CommandType.StoredProcedure

                ' Add the parameters
                .Parameters.Add("@TaxBandId", SqlDbType.Int).Value = TaxBandId_param
                .Parameters("@TaxBandId").Direction = ParameterDirection.Input
                .Parameters.Add("@return", SqlDbType.Int)
                .Parameters("@return").Direction = ParameterDirection.ReturnValue

                ' Execute the command
                dr = Helm4DB.BufferReader(.ExecuteReader(CommandBehavior.Default))

                ' Retrieve parameter output values
                Billing_TaxBandGet = CInt(.Parameters.Item("@return").Value)

            End With

            ' Clean up
            If Cmd IsNot Nothing Then
                Cmd.Parameters.Clear()
                Cmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Fetches all tax bands for a given account.
        ''' </summary>
        ''' <param name="Connection">A valid database connection.</param>
        ''' <param name="AccountId_param">An account Id.</param>
        ''' <param name="dr">On completion, this will contain all the tax bands for the account.</param>
        ''' <returns>An integer (see stored procedure).</returns>
        Friend Shared Function Billing_TaxBandsGet( _
                ByRef Connection As SqlConnection, _
                ByVal AccountId_param As Int32, _
                ByRef dr As IDataReader) As Int32

            ' Create the command object
            Dim Cmd As New SqlCommand()
            ' Opens a reader over all tax bands belonging to one account. The reader ownership
            ' rules are the same as for the other Get calls: the caller closes dr, and the
            ' connection stays open afterwards.
            With Cmd

                ' Set the command type
                .Connection = Connection
                .CommandText = "Billing_TaxBandsGet"
                .CommandType = CommandType.StoredProcedure

                ' Add the parameters
                .Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
                .Parameters("@AccountId").Direction = ParameterDirection.Input
                .Parameters.Add("@return", SqlDbType.Int)
                .Parameters("@return").Direction = ParameterDirection.ReturnValue

                ' Execute the command
                dr = Helm4DB.BufferReader(.ExecuteReader(CommandBehavior.Default))

                ' Retrieve parameter output values
                Billing_TaxBandsGet = CInt(.Parameters.Item("@return").Value)

            End With

            ' Clean up
            If Cmd IsNot Nothing Then
                Cmd.Parameters.Clear()
                Cmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Updates a Tax Band.
        ''' </summary>
        ''' <param name="Connection">A valid database connection.</param>
        ''' <param name="TaxBandId_param">The Id of the tax band.</param>
        ''' <param name="AccountId_param">The account Id.</param>
        ''' <param name="Name_param">The name of the tax band.</param>
        ''' <param name="Percentage_param">The percentage applied to this tax band.</param>
        ''' <param name="LastModifiedDate_param">Last modified date.</param>
        ''' <param name="RecordsAffected">On completion, this will contain the number of
        ''' records updated (should be one).</param>
        ''' <returns>An integer (see stored procedure).</returns>
        Friend Shared Function Billing_TaxBandUpdate( _
                ByRef Connection As SqlConnection, _
                ByVal TaxBandId_param As Int32, _
                ByVal AccountId_param As Int32, _
                ByVal Name_param As String, _
                ByVal Percentage_param As Decimal, _
                ByVal LastModifiedDate_param As Int64, _
                ByRef RecordsAffected As Int32) As Int32

            ' Create the command object
            Dim Cmd As New SqlCommand()
            ' Updates a tax band's account, name and percentage in one call. Every field is sent
            ' each time, not only the changed ones, so the caller supplies current values for the
            ' fields it keeps.
            With Cmd

                ' Set the command type
                .Connection = Connection
                .CommandText = "Billing_TaxBandUpdate"
                .CommandType = CommandType.StoredProcedure

                ' Add the parameters
                .Parameters.Add("@TaxBandId", SqlDbType.Int).Value = TaxBandId_param
                .Parameters("@TaxBandId").Direction = ParameterDirection.Input
                .Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
                .Parameters("@AccountId").Direction = ParameterDirection.Input
                ' As in Billing_TaxBandAdd, the band name goes as VarChar.
                .Parameters.Add("@Name", SqlDbType.VarChar).Value = Name_param
                .Parameters("@Name").Direction = ParameterDirection.Input
                ' Precision and scale again come from the value, so the procedure's declared type
                ' decides rounding.
                .Parameters.Add("@Percentage", SqlDbType.Decimal).Value = Percentage_param
                .Parameters("@Percentage").Direction = ParameterDirection.Input
                ' The same 64-bit date encoding applies as in the other update calls.
                .Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
                .Parameters("@LastModifiedDate").Direction = ParameterDirection.Input
                .Parameters.Add("@return", SqlDbType.Int)
                .Parameters("@return").Direction = ParameterDirection.ReturnValue

                ' Execute
                RecordsAffected = .ExecuteNonQuery()

                ' Retrieve parameter output values
                Billing_TaxBandUpdate = CInt(.Parameters.Item("@return").Value)

            End With

            ' Clean up
            If Cmd IsNot Nothing Then
                Cmd.Parameters.Clear()
                Cmd.Dispose()
            End If

        End Function

        ' =============================================================================================
        '
        '   TAX RULE Stored Procedure Calls
        '
        ' =============================================================================================

        ''' <summary>
        ''' Adds a new Tax Rule to the database.
        ''' </summary>
        ''' <param name="Connection">A valid database connection.</param>
        ''' <param name="AccountId_param">An account Id.</param>
        ''' <param name="Name_param">The name of the Tax Rule.</param>
        ''' <param name="HasTaxCode_param">1 if there is a tax code, or 0 if not.</param>
        ''' <param name="TaxBandId_param">The tax band that will be applied.</param>
        ''' <param name="CountryOrCounty_param">Whether a country or a county is provided.</param>
        ''' <param name="CountryCode_param">The country code.</param>
        ''' <param name="CreationDate_param">The creation date.</param>
        ''' <param name="TaxRuleId_param">On completion, this will contain the new Tax Rule Id.</param>
        ''' <param name="RecordsAffected">On completion, this will contain the number of records 
        ''' added (should be 1).</param>
        ''' <returns>The return value.</returns>
        Friend Shared Function Billing_TaxRuleAdd( _
                ByRef Connection As SqlConnection, _
                ByVal AccountId_param As Int32, _
                ByVal Name_param As String, _
                ByVal HasTaxCode_param As Byte, _
                ByVal TaxBandId_param As Int32, _
                ByVal CountryOrCounty_param As Int32, _
                ByVal CountryCode_param As String, _
                ByVal CreationDate_param As Int64, _
                ByRef TaxRuleId_param As Int32, _
                ByRef RecordsAffected As Int32) As Int32

            ' Create the command object
            Dim Cmd As New SqlCommand()
            ' Inserts a tax rule that ties an account to a tax band, and returns the new rule Id
            ' through TaxRuleId_param.
            With Cmd

                ' Set the command type
                .Connection = Connection
                .CommandText = "Billing_TaxRuleAdd"
                .CommandType = CommandType.StoredProcedure

                ' Add the parameters
                .Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
                .Parameters("@AccountId").Direction = ParameterDirection.Input
                ' The rule name goes as NVarChar, unlike tax band names, which go as VarChar.
                .Parameters.Add("@Name", SqlDbType.NVarChar).Value = Name_param
                .Parameters("@Name").Direction = ParameterDirection.Input
                ' TinyInt covers Byte's full 0 to 255 range, so no value overflows on the way in.
                ' The documented values are only 0 and 1, and nothing here enforces that.
                .Parameters.Add("@HasTaxCode", SqlDbType.TinyInt).Value = HasTaxCode_param
                .Parameters("@HasTaxCode").Direction = ParameterDirection.Input
                .Parameters.Add("@TaxBandId", SqlDbType.Int).Value = TaxBandId_param
                .Parameters("@TaxBandId").Direction = ParameterDirection.Input
                ' This layer passes CountryOrCounty through unchecked. The procedure alone gives
                ' each value its meaning.
                .Parameters.Add("@CountryOrCounty", SqlDbType.Int).Value = CountryOrCounty_param
                .Parameters("@CountryOrCounty").Direction = ParameterDirection.Input
                ' The country code goes as VarChar here but as Char in the country and county
                ' calls. Neither has a size set, so both are sized from the string's length.
                .Parameters.Add("@CountryCode", SqlDbType.VarChar).Value = CountryCode_param
                .Parameters("@CountryCode").Direction = ParameterDirection.Input
                .Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
                .Parameters("@CreationDate").Direction = ParameterDirection.Input
                ' The rule Id is copied back from the procedure after execution. A NULL left in
                ' @TaxRuleId makes CInt throw InvalidCastException.
                .Parameters.Add("@TaxRuleId", SqlDbType.Int).Value = TaxRuleId_param
                .Parameters("@TaxRuleId").Direction = ParameterDirection.InputOutput
                .Parameters.Add("@return", SqlDbType.Int)
                .Parameters("@return").Direction = ParameterDirection.ReturnValue

                ' Execute
                RecordsAffected = .ExecuteNonQuery()

                ' Retrieve parameter output values
                TaxRuleId_param = CInt(.Parameters.Item("@TaxRuleId").Value)
                Billing_TaxRuleAdd = CInt(.Parameters.Item("@return").Value)

            End With

            ' Clean up
            If Cmd IsNot Nothing Then
                Cmd.Parameters.Clear()
                Cmd.Dispose()
            End If

        End Function

        ' =============================================================================================
        '
        '   TAX RULE COUNTRY Stored Procedure Calls
        '
        ' =============================================================================================

        ''' <summary>
        ''' Add a tax rule country.
        ''' </summary>
        ''' <param name="Connection">A valid database connection.</param>
        ''' <param name="TaxRuleId_param">The Tax Rule Id.</param>
        ''' <param name="CountryCode_param">The country code.</param>
        ''' <param name="CreationDate_param">The creation date.</param>
        ''' <param name="TaxRuleCountryId_param">The Tax Country Id.</param>
        ''' <param name="RecordsAffected">On completion, this will contain the number of records
        ''' added (should be one).</param>
        ''' <returns>An integer (see stored procedure for details).</returns>
        Friend Shared Function Billing_TaxRuleCountryAdd( _
                ByRef Connection As SqlConnection, _
                ByVal TaxRuleId_param As Int32, _
                ByVal CountryCode_param As String, _
                ByVal CreationDate_param As Int64, _
                ByRef TaxRuleCountryId_param As Int32, _
                ByRef RecordsAffected As Int32) As Int32

            ' Create the command object
            Dim Cmd As New SqlCommand()
            ' Attaches a country to an existing tax rule and returns the new link Id through
            ' TaxRuleCountryId_param. The link has its own Id, separate from the rule Id.
            With Cmd

                ' Set the command type
                .Connection = Connection
                .CommandText = "Billing_TaxRuleCountryAdd"
                .CommandType = CommandType.StoredProcedure

                ' Add the parameters
                .Parameters.Add("@TaxRuleId", SqlDbType.Int).Value = TaxRuleId_param
                .Parameters("@TaxRuleId").Direction = ParameterDirection.Input
                ' Char with no size set takes its length from the value. SQL Server's = comparison
                ' ignores trailing spaces, so padded and unpadded codes still match.
                .Parameters.Add("@CountryCode", SqlDbType.Char).Value = CountryCode_param
                .Parameters("@CountryCode").Direction = ParameterDirection.Input
                .Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
                .Parameters("@CreationDate").Direction = ParameterDirection.Input
                ' As with the other Add calls, the caller's value goes in and the procedure's
                ' value comes back. A NULL output makes CInt throw.
                .Parameters.Add("@TaxRuleCountryId", SqlDbType.Int).Value = TaxRuleCountryId_param
                .Parameters("@TaxRuleCountryId").Direction = ParameterDirection.InputOutput
                .Parameters.Add("@return", SqlDbType.Int)
                .Parameters("@return").Direction = ParameterDirection.ReturnValue

                ' Execute
                RecordsAffected = .ExecuteNonQuery()

                ' Retrieve parameter output values
                TaxRuleCountryId_param = CInt(.Parameters.Item("@TaxRuleCountryId").Value)
                Billing_TaxRuleCountryAdd = CInt(.Parameters.Item("@return").Value)

            End With

            ' Clean up
            If Cmd IsNot Nothing Then
                Cmd.Parameters.Clear()
                Cmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Delete a tax rule country.
        ''' </summary>
        ''' <param name="Connection">A valid database connection.</param>
        ''' <param name="TaxRuleCountryId_param">A tax rule country Id.</param>
        ''' <param name="RecordsAffected">On completion, this will contain the number of records
        ''' affected (should be one).</param>
        ''' <returns>An integer (see stored procedure).</returns>
        Friend Shared Function Billing_TaxRuleCountryDelete( _
                ByRef Connection As SqlConnection, _
                ByVal TaxRuleCountryId_param As Int32, _
                ByRef RecordsAffected As Int32) As Int32

            ' Create the command object
            Dim Cmd As New SqlCommand()
            ' Removes one country link by the link's own Id, not by the tax rule Id. The rule
            ' itself is not touched by this call.
            With Cmd

                ' Set the command type
                .Connection = Connection
                .CommandText = "Billing_TaxRuleCountryDelete"
                .CommandType = CommandType.StoredProcedure

                ' Add the parameters
                .Parameters.Add("@TaxRuleCountryId", SqlDbType.Int).Value = TaxRuleCountryId_param
                .Parameters("@TaxRuleCountryId").Direction = ParameterDirection.Input
                .Parameters.Add("@return", SqlDbType.Int)
                .Parameters("@return").Direction = ParameterDirection.ReturnValue

                ' Execute
                RecordsAffected = .ExecuteNonQuery()

                ' Retrieve parameter output values
                Billing_TaxRuleCountryDelete = CInt(.Parameters.Item("@return").Value)

            End With

            ' Clean up
            If Cmd IsNot Nothing Then
                Cmd.Parameters.Clear()
                Cmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Get a tax rule country.
        ''' </summary>
        ''' <param name="Connection">A valid database connection.</param>
        ''' <param name="TaxRuleCountryId_param">A tax rule country Id.</param>
        ''' <param name="dr">On completion, this will contain the tax rule country data.</param>
        Friend Shared Function Billing_TaxRuleCountryGet( _
                ByRef Connection As SqlConnection, _
                ByVal TaxRuleCountryId_param As Int32, _
                ByRef dr As IDataReader) As Int32

            ' Create the command object
            Dim Cmd As New SqlCommand()
            ' Opens a reader over one country link. The returned integer is the procedure's return
            ' code. The caller closes dr.
            With Cmd

                ' Set the command type
                .Connection = Connection
                .CommandText = "Billing_TaxRuleCountryGet"
                .CommandType = CommandType.StoredProcedure

                ' Add the parameters
                .Parameters.Add("@TaxRuleCountryId", SqlDbType.Int).Value = TaxRuleCountryId_param
                .Parameters("@TaxRuleCountryId").Direction = ParameterDirection.Input
                .Parameters.Add("@return", SqlDbType.Int)
                .Parameters("@return").Direction = ParameterDirection.ReturnValue

                ' Execute the command
                dr = Helm4DB.BufferReader(.ExecuteReader(CommandBehavior.Default))

                ' Retrieve parameter output values
                Billing_TaxRuleCountryGet = CInt(.Parameters.Item("@return").Value)

            End With

            ' Clean up
            If Cmd IsNot Nothing Then
                Cmd.Parameters.Clear()
                Cmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Get all tax rule countries for a given Tax Rule Id.
        ''' </summary>
        ''' <param name="Connection">A valid database connection.</param>
        ''' <param name="TaxRuleId_param">A Tax Rule Id.</param>
        ''' <param name="dr">On completion, this will contain the tax rule countries.</param>
        ''' <returns>An integer (see stored procedure).</returns>
        Friend Shared Function Billing_TaxRuleCountrysGet( _
                ByRef Connection As SqlConnection, _
                ByVal TaxRuleId_param As Int32, _
                ByRef dr As IDataReader) As Int32

            ' Create the command object
            Dim Cmd As New SqlCommand()
            ' Opens a reader over every country link of one tax rule. The caller closes dr.
            With Cmd

                ' Set the command type
                .Connection = Connection
                ' The name must match the procedure character for character, spelling included.
                .CommandText = "Billing_TaxRuleCountrysGet"
                .CommandType = CommandType.StoredProcedure

                ' Add the parameters
                .Parameters.Add("@TaxRuleId", SqlDbType.Int).Value = TaxRuleId_param
                .Parameters("@TaxRuleId").Direction = ParameterDirection.Input
                .Parameters.Add("@return", SqlDbType.Int)
                .Parameters("@return").Direction = ParameterDirection.ReturnValue

                ' Execute the command
                dr = Helm4DB.BufferReader(.ExecuteReader(CommandBehavior.Default))

                ' Retrieve parameter output values
                Billing_TaxRuleCountrysGet = CInt(.Parameters.Item("@return").Value)

            End With

            ' Clean up
            If Cmd IsNot Nothing Then
                Cmd.Parameters.Clear()
                Cmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Update a Tax Rule Country.
        ''' </summary>
        ''' <param name="Connection">A valid database connection.</param>
        ''' <param name="TaxRuleCountryId_param">A tax rule country Id.</param>
        ''' <param name="TaxRuleId_param">A tax rule Id.</param>
        ''' <param name="CountryCode_param">A country code.</param>
        ''' <param name="LastModifiedDate_param">The last modified date.</param>
        ''' <param name="RecordsAffected">On completion, this will contain the number of
        ''' records updated (should be one).</param>
        ''' <returns>An integer (see stored procedure).</returns>
        Friend Shared Function Billing_TaxRuleCountryUpdate( _
                ByRef Connection As SqlConnection, _
                ByVal TaxRuleCountryId_param As Int32, _
                ByVal TaxRuleId_param As Int32, _
                ByVal CountryCode_param As String, _
                ByVal LastModifiedDate_param As Int64, _
                ByRef RecordsAffected As Int32) As Int32

            ' Create the command object
            Dim Cmd As New SqlCommand()
            ' Updates one country link. The rule Id and country code are both sent alongside the
            ' link Id on every call.
            With Cmd

                ' Set the command type
                .Connection = Connection
                .CommandText = "Billing_TaxRuleCountryUpdate"
                .CommandType = CommandType.StoredProcedure

                ' Add the parameters
                .Parameters.Add("@TaxRuleCountryId", SqlDbType.Int).Value = TaxRuleCountryId_param
                .Parameters("@TaxRuleCountryId").Direction = ParameterDirection.Input
                .Parameters.Add("@TaxRuleId", SqlDbType.Int).Value = TaxRuleId_param
                .Parameters("@TaxRuleId").Direction = ParameterDirection.Input
                ' Char with no size set, as in Billing_TaxRuleCountryAdd.
                .Parameters.Add("@CountryCode", SqlDbType.Char).Value = CountryCode_param
                .Parameters("@CountryCode").Direction = ParameterDirection.Input
                .Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
                .Parameters("@LastModifiedDate").Direction = ParameterDirection.Input
                .Parameters.Add("@return", SqlDbType.Int)
                .Parameters("@return").Direction = ParameterDirection.ReturnValue

                ' Execute
                RecordsAffected = .ExecuteNonQuery()

                ' Retrieve parameter output values
                Billing_TaxRuleCountryUpdate = CInt(.Parameters.Item("@return").Value)

            End With

            ' Clean up
            If Cmd IsNot Nothing Then
                Cmd.Parameters.Clear()
                Cmd.Dispose()
            End If

        End Function

        ' =============================================================================================
        '
        '   TAX RULE COUNTY Stored Procedure Calls
        '
        ' =============================================================================================

        ''' <summary>
        ''' Add a Tax Rule County.
        ''' </summary>
        ''' <param name="Connection">A valid database connection.</param>
        ''' <param name="TaxRuleId_param">The Tax Rule Id.</param>
        ''' <param name="CountyCode_param">The county code.</param>
        ''' <param name="CountryCode_param">The country code.</param>
        ''' <param name="CreationDate_param">The creation date.</param>
        ''' <param name="TaxRuleCountyId_param">The Tax County Id.</param>
        ''' <param name="RecordsAffected">On completion, this will contain the number of records
        ''' added (should be 1).</param>
        ''' <returns>An integer (see stored procedure).</returns>
        Friend Shared Function Billing_TaxRuleCountyAdd( _
                ByRef Connection As SqlConnection, _
                ByVal TaxRuleId_param As Int32, _
                ByVal CountyCode_param As String, _
                ByVal CountryCode_param As String, _
                ByVal CreationDate_param As Int64, _
                ByRef TaxRuleCountyId_param As Int32, _
                ByRef RecordsAffected As Int32) As Int32

            ' Create the command object
            Dim Cmd As New SqlCommand()
            ' Attaches a county, together with its country code, to a tax rule. The new link Id
            ' comes back through TaxRuleCountyId_param.
            With Cmd

                ' Set the command type
                .Connection = Connection
                .CommandText = "Billing_TaxRuleCountyAdd"
                .CommandType = CommandType.StoredProcedure

                ' Add the parameters
                .Parameters.Add("@TaxRuleId", SqlDbType.Int).Value = TaxRuleId_param
                .Parameters("@TaxRuleId").Direction = ParameterDirection.Input
                ' The county code goes as variable-length VarChar, while the country code beside
                ' it goes as fixed-length Char.
                .Parameters.Add("@CountyCode", SqlDbType.VarChar).Value = CountyCode_param
                .Parameters("@CountyCode").Direction = ParameterDirection.Input
                .Parameters.Add("@CountryCode", SqlDbType.Char).Value = CountryCode_param
                .Parameters("@CountryCode").Direction = ParameterDirection.Input
                .Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
                .Parameters("@CreationDate").Direction = ParameterDirection.Input
                ' The link Id is copied back after execution. A NULL output makes CInt throw
                ' InvalidCastException.
                .Parameters.Add("@TaxRuleCountyId", SqlDbType.Int).Value = TaxRuleCountyId_param
                .Parameters("@TaxRuleCountyId").Direction = ParameterDirection.InputOutput
                .Parameters.Add("@return", SqlDbType.Int)
                .Parameters("@return").Direction = ParameterDirection.ReturnValue

                ' Execute
                RecordsAffected = .ExecuteNonQuery()

                ' Retrieve parameter output values
                TaxRuleCountyId_param = CInt(.Parameters.Item("@TaxRuleCountyId").Value)
                Billing_TaxRuleCountyAdd = CInt(.Parameters.Item("@return").Value)

            End With

            ' Clean up
            If Cmd IsNot Nothing Then
                Cmd.Parameters.Clear()
                Cmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Delete a tax rule county.
        ''' </summary>
        ''' <param name="Connection">A valid database connection.</param>
        ''' <param name="TaxRuleCountyId_param">A tax rule county Id.</param>
        ''' <param name="RecordsAffected">On completion, this will contain the number of records
        ''' affected (should be one).</param>
        ''' <returns>An integer (see stored procedure).</returns>
        Friend Shared Function Billing_TaxRuleCountyDelete( _
                ByRef Connection As SqlConnection, _
                ByVal TaxRuleCountyId_param As Int32, _
                ByRef RecordsAffected As Int32) As Int32

            ' Create the command object
            Dim Cmd As New SqlCommand()
            ' Removes one county link by the link's own Id. RecordsAffected may be -1 if the
            ' procedure sets NOCOUNT ON.
            With Cmd

                ' Set the command type
                .Connection = Connection
                .CommandText = "Billing_TaxRuleCountyDelete"
                .CommandType = CommandType.StoredProcedure

                ' Add the parameters
                .Parameters.Add("@TaxRuleCountyId", SqlDbType.Int).Value = TaxRuleCountyId_param
                .Parameters("@TaxRuleCountyId").Direction = ParameterDirection.Input
                .Parameters.Add("@return", SqlDbType.Int)
                .Parameters("@return").Direction = ParameterDirection.ReturnValue

                ' Execute
                RecordsAffected = .ExecuteNonQuery()

                ' Retrieve parameter output values
                Billing_TaxRuleCountyDelete = CInt(.Parameters.Item("@return").Value)

            End With

            ' Clean up
            If Cmd IsNot Nothing Then
                Cmd.Parameters.Clear()
                Cmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Get a tax rule county.
        ''' </summary>
        ''' <param name="Connection">A valid database connection.</param>
        ''' <param name="TaxRuleCountyId_param">A tax rule county Id.</param>
        ''' <param name="dr">On completion, this will contain the tax rule county data.</param>
        Friend Shared Function Billing_TaxRuleCountyGet( _
                ByRef Connection As SqlConnection, _
                ByVal TaxRuleCountyId_param As Int32, _
                ByRef dr As IDataReader) As Int32

            ' Create the command object
            Dim Cmd As New SqlCommand()
            ' Opens a reader over one county link. The returned integer is the procedure's return
            ' code, and the caller closes dr.
            With Cmd

                ' Set the command type
                .Connection = Connection
                .CommandText = "Billing_TaxRuleCountyGet"
                .CommandType = CommandType.StoredProcedure

                ' Add the parameters
                .Parameters.Add("@TaxRuleCountyId", SqlDbType.Int).Value = TaxRuleCountyId_param
                .Parameters("@TaxRuleCountyId").Direction = ParameterDirection.Input
                .Parameters.Add("@return", SqlDbType.Int)
                .Parameters("@return").Direction = ParameterDirection.ReturnValue

                ' Execute the command
                dr = Helm4DB.BufferReader(.ExecuteReader(CommandBehavior.Default))

                ' Retrieve parameter output values
                Billing_TaxRuleCountyGet = CInt(.Parameters.Item("@return").Value)

            End With

            ' Clean up
            If Cmd IsNot Nothing Then
                Cmd.Parameters.Clear()
                Cmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Get all tax rule counties for a given Tax Rule Id.
        ''' </summary>
        ''' <param name="Connection">A valid database connection.</param>
        ''' <param name="TaxRuleId_param">A Tax Rule Id.</param>
        ''' <param name="dr">On completion, this will contain the tax rule countys.</param>
        ''' <returns>An integer (see stored procedure).</returns>
        Friend Shared Function Billing_TaxRuleCountysGet( _
                ByRef Connection As SqlConnection, _
                ByVal TaxRuleId_param As Int32, _
                ByRef dr As IDataReader) As Int32

            ' Create the command object
            Dim Cmd As New SqlCommand()
            ' Opens a reader over every county link of one tax rule. The caller owns dr.
            With Cmd

                ' Set the command type
                .Connection = Connection
                ' The name must match the procedure exactly, spelling included.
                .CommandText = "Billing_TaxRuleCountysGet"
                .CommandType = CommandType.StoredProcedure

                ' Add the parameters
                .Parameters.Add("@TaxRuleId", SqlDbType.Int).Value = TaxRuleId_param
                .Parameters("@TaxRuleId").Direction = ParameterDirection.Input
                .Parameters.Add("@return", SqlDbType.Int)
                .Parameters("@return").Direction = ParameterDirection.ReturnValue

                ' Execute the command
                dr = Helm4DB.BufferReader(.ExecuteReader(CommandBehavior.Default))

                ' Retrieve parameter output values
                Billing_TaxRuleCountysGet = CInt(.Parameters.Item("@return").Value)

            End With

            ' Clean up
            If Cmd IsNot Nothing Then
                Cmd.Parameters.Clear()
                Cmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Update a Tax Rule County.
        ''' </summary>
        ''' <param name="Connection">A valid database connection.</param>
        ''' <param name="TaxRuleCountyId_param">A tax rule county Id.</param>
        ''' <param name="TaxRuleId_param">A tax rule Id.</param>
        ''' <param name="CountyCode_param">A county code.</param>
        ''' <param name="CountryCode_param">A country code.</param>
        ''' <param name="LastModifiedDate_param">The last modified date.</param>
        ''' <param name="RecordsAffected">On completion, this will contain the number of
        ''' records updated (should be one).</param>
        ''' <returns>An integer (see stored procedure).</returns>
        Friend Shared Function Billing_TaxRuleCountyUpdate( _
                ByRef Connection As SqlConnection, _
                ByVal TaxRuleCountyId_param As Int32, _
                ByVal TaxRuleId_param As Int32, _
                ByVal CountyCode_param As String, _
                ByVal CountryCode_param As String, _
                ByVal LastModifiedDate_param As Int64, _
                ByRef RecordsAffected As Int32) As Int32

            ' Create the command object
            Dim Cmd As New SqlCommand()
            ' Updates one county link. The rule Id, county code and country code are all sent on
            ' every call.
            With Cmd

                ' Set the command type
                .Connection = Connection
                .CommandText = "Billing_TaxRuleCountyUpdate"
                .CommandType = CommandType.StoredProcedure

                ' Add the parameters
                .Parameters.Add("@TaxRuleCountyId", SqlDbType.Int).Value = TaxRuleCountyId_param
                .Parameters("@TaxRuleCountyId").Direction = ParameterDirection.Input
                .Parameters.Add("@TaxRuleId", SqlDbType.Int).Value = TaxRuleId_param
                .Parameters("@TaxRuleId").Direction = ParameterDirection.Input
                .Parameters.Add("@CountyCode", SqlDbType.VarChar).Value = CountyCode_param
                .Parameters("@CountyCode").Direction = ParameterDirection.Input
                .Parameters.Add("@CountryCode", SqlDbType.Char).Value = CountryCode_param
                .Parameters("@CountryCode").Direction = ParameterDirection.Input
                .Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
                .Parameters("@LastModifiedDate").Direction = ParameterDirection.Input
                .Parameters.Add("@return", SqlDbType.Int)
                .Parameters("@return").Direction = ParameterDirection.ReturnValue

                ' Execute
                RecordsAffected = .ExecuteNonQuery()

                ' Retrieve parameter output values
                Billing_TaxRuleCountyUpdate = CInt(.Parameters.Item("@return").Value)

            End With

            ' Clean up
            If Cmd IsNot Nothing Then
                Cmd.Parameters.Clear()
                Cmd.Dispose()
            End If

        End Function

        ' =============================================================================================
        ' TAX RULE Stored Procedure Calls
        ' =============================================================================================
        ''' <summary>
        ''' Delete a Tax Rule.
        ''' </summary>
        ''' <param name="Connection">A valid database connection.</param>
        ''' <param name="TaxRuleId_param">A tax rule Id.</param>
        ''' <param name="RecordsAffected">On completion, this will contain the number of records
        ''' affected (should be 1).</param>
        ''' <returns>An integer (see stored procedure).</returns>
        Friend Shared Function Billing_TaxRuleDelete( _
                ByRef Connection As SqlConnection, _
                ByVal TaxRuleId_param As Int32, _
                ByRef RecordsAffected As Int32) As Int32

            ' Create the command object
            Dim Cmd As New SqlCommand()
            ' Deletes a tax rule by Id. This call passes only the rule Id, so whether its country
            ' and county links go with it is decided on the database side.
            With Cmd

                ' Set the command type
                .Connection = Connection
                .CommandText = "Billing_TaxRuleDelete"
                .CommandType = CommandType.StoredProcedure

                ' Add the parameters
                .Parameters.Add("@TaxRuleId", SqlDbType.Int).Value = TaxRuleId_param
                .Parameters("@TaxRuleId").Direction = ParameterDirection.Input
                .Parameters.Add("@return", SqlDbType.Int)
                .Parameters("@return").Direction = ParameterDirection.ReturnValue

                ' Execute
                RecordsAffected = .ExecuteNonQuery()

                ' Retrieve return value
                Billing_TaxRuleDelete = CInt(.Parameters.Item("@return").Value)

            End With

            ' Clean up
            If Cmd IsNot Nothing Then
                Cmd.Parameters.Clear()
                Cmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Gets the tax rule for a given country.
        ''' </summary>
        ''' <param name="Connection">A valid database connection.</param>
        ''' <param name="AccountId_param">An account Id.</param>
        ''' <param name="CountryCode_param">The country code.</param>
        ''' <param name="dr">On completion, this will contain the tax rule.</param>
        ''' <returns>An integer (see stored procedure).</returns>
        Friend Shared Function Billing_TaxRuleForCountryGet( _
                ByRef Connection As SqlConnection, _
                ByVal AccountId_param As Int32, _
                ByVal CountryCode_param As String, _
                ByRef dr As IDataReader) As Int32

            ' Create the command object
            Dim Cmd As New SqlCommand()
            ' Looks up an account's tax rule for one country code. Whether a rule was found shows
            ' only in whether dr.Read() returns True, and the caller must close dr.
            With Cmd

                ' Set the command type
                .Connection = Connection
                .CommandText = "Billing_TaxRuleForCountryGet"
                .CommandType = CommandType.StoredProcedure

                ' Add the parameters
                .Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
                .Parameters("@AccountId").Direction = ParameterDirection.Input
                ' The code goes as Char, sized from the value. Trailing spaces do not affect SQL
                ' Server's = comparison.
                .Parameters.Add("@CountryCode", SqlDbType.Char).Value = CountryCode_param
                .Parameters("@CountryCode").Direction = ParameterDirection.Input
                .Parameters.Add("@return", SqlDbType.Int)
                .Parameters("@return").Direction = ParameterDirection.ReturnValue

                ' Execute the command
                dr = Helm4DB.BufferReader(.ExecuteReader(CommandBehavior.Default))

                ' Retrieve parameter output values
                Billing_TaxRuleForCountryGet = CInt(.Parameters.Item("@return").Value)

            End With

            ' Clean up
            If Cmd IsNot Nothing Then
                Cmd.Parameters.Clear()
                Cmd.Dispose()
            End If

        End Function

        ''' <summary>
        ''' Gets the tax rule for a given county.
        ''' </summary>
        ''' <param name="Connection">A valid database connection.</param>
        ''' <param name="AccountId_param">The account Id.</param>
        ''' <param name="CountyCode_param">A county code.</param>
        ''' <param name="CountryCode_param">A country code.</param>
        ''' <param name="dr">On completion, this will contain the tax rule.</param>
        ''' <returns>An integer (see stored procedure).</returns>
        Friend Shared Function Billing_TaxRuleForCountyGet( _
                ByRef Connection As SqlConnection, _
                ByVal AccountId_param As Int32, _
                ByVal CountyCode_param As String, _
                ByVal CountryCode_param As String, _
                ByRef dr As IDataReader) As Int32

            ' Create the command object
            Dim Cmd As New SqlCommand()
            ' Looks up an account's tax rule for a county within a country. Both codes are sent,
            ' and the caller reads and closes dr as with the country lookup.
            With Cmd

                ' Set the command type
                .Connection = Connection
                .CommandText = "Billing_TaxRuleForCountyGet"
                .CommandType = CommandType.StoredProcedure

                ' Add the parameters
                .Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
                .Parameters("@AccountId").Direction = ParameterDirection.Input
                ' The county code goes as VarChar and the country code as Char, matching the types
                ' used when county links are added.
                .Parameters.Add("@CountyCode", SqlDbType.VarChar).Value = CountyCode_param
                .Parameters("@CountyCode").Direction = ParameterDirection.Input
                .Parameters.Add("@CountryCode", SqlDbType.Char).Value = CountryCode_param
                .Parameters("@CountryCode").Direction = ParameterDirection.Input
                .Parameters.Add("@return", SqlDbType.Int)
                .Parameters("@return").Direction = ParameterDirection.ReturnValue

                ' Execute the command
                dr = Helm4DB.BufferReader(.ExecuteReader(CommandBehavior.Default))

                ' Retrieve parameter output values
                Billing_TaxRuleForCountyGet = CInt(.Parameters.Item("@return").Value)

            End With

            ' Clean up
            If Cmd IsNot Nothing Then
                Cmd.Parameters.Clear()
                Cmd.Dispose()
            End If

        End Function

    End Class

End Namespace
