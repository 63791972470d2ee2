Imports SOLTAVIK.Helm.LowLevel.DAL

Imports SOLTAVIK.Helm.Enums
Imports SOLTAVIK.Helm.LowLevel

Partial Public NotInheritable Class Helm4DB

    'A command timeout set to 5 minutes

#Region " DomainRegistrationExtProperty "

    ''' <summary>
    ''' Sends the edited definition of a manual property for one DomainRegistrationExtId.
    ''' RecordsAffected receives the row count, and the procedure's return code is returned. The
    ''' connection must already be open, or SqlClient throws before the procedure runs.
    ''' </summary>
    Public Shared Function DomainRegistrationManualPropertyUpdate(ByRef Connection As System.Data.SqlClient.SqlConnection, ByVal DomainRegistrationExtId_param As Integer, ByVal OriginalPropertyName_param As String, ByVal PropertyName_param As String, ByVal FriendlyName_param As String, ByVal PropertyType_param As Short, ByVal DataType_param As String, ByVal RegularExpression_param As String, ByVal MinimumValue_param As Integer, ByVal MaximumValue_param As Integer, ByVal DefaultValue_param As String, ByVal Required_param As Boolean, ByVal IsTransferProperty_param As Boolean, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        ' A new command is built on every call and nothing is kept in shared fields, so the
        ' caller's connection is the only state that lasts across calls. SqlConnection is not
        ' thread-safe, so two threads must not pass the same connection to these methods at the
        ' same time.
        Dim comm As New System.Data.SqlClient.SqlCommand
        ' When the connection has a local transaction begun with BeginTransaction, SqlClient
        ' throws InvalidOperationException from the Execute call unless the command's Transaction
        ' property is set. No method here sets it, so these calls cannot run inside such a
        ' transaction on this connection.
        comm.Connection = Connection
        ' CommandTimeout counts seconds, so 300 gives each call 300 / 60 = 5 minutes before
        ' SqlClient aborts it with a timeout exception.
        comm.CommandTimeout = COMMAND_TIMEOUT
        ' SQL Server resolves the unqualified procedure name against the login's default schema
        ' first and then dbo. A login with a different default schema can therefore reach another
        ' procedure with the same name.
        comm.CommandText = "DomainRegistrationManualPropertyUpdate"
        ' With CommandType.StoredProcedure, CommandText is only the procedure name. Parameters
        ' are bound by name, so each name added below must match the procedure's parameter
        ' exactly, while the order of the Add calls does not matter.
        comm.CommandType = System.Data.CommandType.StoredProcedure
        ' Integer maps straight to Int with no conversion, so the whole range, including 0 and
        ' negative ids, reaches the procedure as given. No existence check is made here.
        comm.Parameters.Add("@DomainRegistrationExtId", System.Data.SqlDbType.Int).Value = DomainRegistrationExtId_param
        comm.Parameters("@DomainRegistrationExtId").Direction = System.Data.ParameterDirection.Input
        ' A String parameter whose Value is Nothing is not sent at all. The procedure then
        ' fails with a missing-parameter error unless it declares a default, so every text
        ' argument must be a non-Nothing string.
        comm.Parameters.Add("@OriginalPropertyName", System.Data.SqlDbType.VarChar).Value = OriginalPropertyName_param
        comm.Parameters("@OriginalPropertyName").Direction = System.Data.ParameterDirection.Input
        ' No size is set, so SqlClient takes the length from the value on each call.
        comm.Parameters.Add("@PropertyName", System.Data.SqlDbType.VarChar).Value = PropertyName_param
        comm.Parameters("@PropertyName").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@FriendlyName", System.Data.SqlDbType.VarChar).Value = FriendlyName_param
        comm.Parameters("@FriendlyName").Direction = System.Data.ParameterDirection.Input
        ' Short maps to SmallInt, so the range -32768 to 32767 is the same on both sides with
        ' no narrowing.
        comm.Parameters.Add("@PropertyType", System.Data.SqlDbType.SmallInt).Value = PropertyType_param
        comm.Parameters("@PropertyType").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@DataType", System.Data.SqlDbType.VarChar).Value = DataType_param
        comm.Parameters("@DataType").Direction = System.Data.ParameterDirection.Input
        ' The pattern is sent as plain text and is never compiled or tested on this side, so a
        ' malformed expression reaches the database unchanged.
        comm.Parameters.Add("@RegularExpression", System.Data.SqlDbType.VarChar).Value = RegularExpression_param
        comm.Parameters("@RegularExpression").Direction = System.Data.ParameterDirection.Input
        ' MinimumValue and MaximumValue are sent independently and never compared here. For
        ' example, a minimum of 10 and a maximum of 5 both reach the procedure exactly as passed.
        comm.Parameters.Add("@MinimumValue", System.Data.SqlDbType.Int).Value = MinimumValue_param
        comm.Parameters("@MinimumValue").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@MaximumValue", System.Data.SqlDbType.Int).Value = MaximumValue_param
        comm.Parameters("@MaximumValue").Direction = System.Data.ParameterDirection.Input
        ' DefaultValue is sent as text whatever DataType says. Nothing here checks it against
        ' DataType, RegularExpression or the minimum and maximum, so any such rule must live in
        ' the procedure or the caller.
        comm.Parameters.Add("@DefaultValue", System.Data.SqlDbType.VarChar).Value = DefaultValue_param
        comm.Parameters("@DefaultValue").Direction = System.Data.ParameterDirection.Input
        ' A Boolean bound as Bit is sent as 1 for True and 0 for False.
        comm.Parameters.Add("@Required", System.Data.SqlDbType.Bit).Value = Required_param
        comm.Parameters("@Required").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@IsTransferProperty", System.Data.SqlDbType.Bit).Value = IsTransferProperty_param
        comm.Parameters("@IsTransferProperty").Direction = System.Data.ParameterDirection.Input
        ' The Long is passed as BigInt with no conversion, so the unit of this date is
        ' whatever the caller uses.
        comm.Parameters.Add("@LastModifiedDate", System.Data.SqlDbType.BigInt).Value = LastModifiedDate_param
        comm.Parameters("@LastModifiedDate").Direction = System.Data.ParameterDirection.Input
        ' The name "@return" is arbitrary. The ReturnValue direction is what makes SqlClient
        ' fill this parameter with the procedure's RETURN value, which SQL Server always types
        ' as int.
        comm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        comm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue
        ' ExecuteNonQuery counts rows touched by the procedure's statements, including rows
        ' changed by triggers. It yields -1 when the procedure sets NOCOUNT ON, so check the
        ' returned code rather than relying on RecordsAffected.
        RecordsAffected = comm.ExecuteNonQuery()
        ' The return code must be read before Parameters.Clear runs below. Once the collection is
        ' empty, looking up "@return" by name throws instead of yielding the value.
        Dim output As Integer = CType(comm.Parameters("@return").Value, Integer)
        ' Cleanup is reached only when ExecuteNonQuery returned. If it threw (a timeout, a
        ' procedure error, a broken connection), the exception leaves the method before
        ' RecordsAffected is assigned, so that variable keeps the value the caller passed in, and
        ' the command is left to the garbage collector.
        If comm IsNot Nothing Then
            comm.Parameters.Clear()
            comm.Dispose()
        End If
        ' The code is returned unchanged, and its meaning is set by the procedure.
        Return output
    End Function

    ''' <summary>
    ''' Opens a reader over the custom properties of one domain registration and hands it back
    ''' through dr. The caller owns the reader and must close it. Because
    ''' CommandBehavior.Default is used, closing the reader leaves the connection open.
    ''' </summary>
    Public Shared Function DomainRegistrationPropertiesGet(ByRef Connection As System.Data.SqlClient.SqlConnection, ByVal DomainRegistrationId_param As Integer, ByRef dr As System.Data.IDataReader) As Integer
        ' Connection is declared ByRef but is never reassigned in any of these methods, so the
        ' caller's variable is left unchanged.
        Dim comm As New System.Data.SqlClient.SqlCommand
        comm.Connection = Connection
        comm.CommandTimeout = COMMAND_TIMEOUT
        comm.CommandText = "DomainRegistrationPropertiesGet"
        comm.CommandType = System.Data.CommandType.StoredProcedure
        comm.Parameters.Add("@DomainRegistrationId", System.Data.SqlDbType.Int).Value = DomainRegistrationId_param
        comm.Parameters("@DomainRegistrationId").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        comm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue
        ' Disposing the command below does not close this reader. It stays usable until the
        ' caller closes it.
        dr = BufferReader(comm.ExecuteReader(System.Data.CommandBehavior.Default))
        ' SqlClient fills ReturnValue and Output parameters only after the SqlDataReader from
        ' ExecuteReader has been closed. A meaningful code here therefore depends on BufferReader
        ' having read the results through and closed that reader before it returns.
        Dim output As Integer = CType(comm.Parameters("@return").Value, Integer)
        ' The reader assigned to dr above is not reached by Parameters.Clear or Dispose, so dr and
        ' the return code both get back to the caller.
        If comm IsNot Nothing Then
            comm.Parameters.Clear()
            comm.Dispose()
        End If
        ' If ExecuteReader throws, the method ends before dr is assigned, so dr keeps whatever the
        ' caller passed. A caller that reuses one dr variable across calls must not treat that
        ' leftover reader as this call's result.
        Return output
    End Function

    ''' <summary>
    ''' Adds one named property value to a domain registration, stamped with its creation date.
    ''' </summary>
    Public Shared Function DomainRegistrationPropertyAdd(ByRef Connection As System.Data.SqlClient.SqlConnection, ByVal DomainRegistrationID_param As Integer, ByVal PropertyName_param As String, ByVal PropertyValue_param As String, ByVal CreationDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        ' The command is set up as in DomainRegistrationManualPropertyUpdate: a timeout, the
        ' procedure name, parameters bound by name, and a ReturnValue parameter for the code.
        Dim comm As New System.Data.SqlClient.SqlCommand
        comm.Connection = Connection
        comm.CommandTimeout = COMMAND_TIMEOUT
        comm.CommandText = "DomainRegistrationPropertyAdd"
        comm.CommandType = System.Data.CommandType.StoredProcedure
        ' The id is sent unchecked, so an id with no matching registration reaches the procedure.
        ' Whether that fails, inserts or is ignored depends only on the procedure.
        comm.Parameters.Add("@DomainRegistrationID", System.Data.SqlDbType.Int).Value = DomainRegistrationID_param
        comm.Parameters("@DomainRegistrationID").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@PropertyName", System.Data.SqlDbType.VarChar).Value = PropertyName_param
        comm.Parameters("@PropertyName").Direction = System.Data.ParameterDirection.Input
        ' PropertyValue goes as NVarChar, so Unicode text is kept. PropertyName is VarChar and
        ' is converted to the database code page.
        comm.Parameters.Add("@PropertyValue", System.Data.SqlDbType.NVarChar).Value = PropertyValue_param
        comm.Parameters("@PropertyValue").Direction = System.Data.ParameterDirection.Input
        ' No clock is read anywhere in this file. The stamp is exactly the Long the caller
        ' computed, so every caller must use the same unit and epoch as the rows already stored.
        comm.Parameters.Add("@CreationDate", System.Data.SqlDbType.BigInt).Value = CreationDate_param
        comm.Parameters("@CreationDate").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        comm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue
        ' Adding a name that already exists surfaces either as a SqlException, if the procedure
        ' raises an error, or as a code in the return value. This method passes either one on
        ' unchanged and does not tell them apart.
        RecordsAffected = comm.ExecuteNonQuery()
        Dim output As Integer = CType(comm.Parameters("@return").Value, Integer)
        If comm IsNot Nothing Then
            comm.Parameters.Clear()
            comm.Dispose()
        End If
        ' The code goes back as the Function result, and RecordsAffected goes back through its
        ' ByRef argument.
        Return output
    End Function

    ''' <summary>
    ''' Deletes one property by registration id and name. ExecuteNonQuery throws only if the
    ''' procedure raises an error, so a delete that matches nothing returns normally.
    ''' </summary>
    Public Shared Function DomainRegistrationPropertyDelete(ByRef Connection As System.Data.SqlClient.SqlConnection, ByVal DomainRegistrationId_param As Integer, ByVal PropertyName_param As String, ByRef RecordsAffected As Integer) As Integer
        ' Only the registration id and the property name identify the row. No date or value is
        ' sent, so the delete does not depend on the property's current value.
        Dim comm As New System.Data.SqlClient.SqlCommand
        comm.Connection = Connection
        comm.CommandTimeout = COMMAND_TIMEOUT
        comm.CommandText = "DomainRegistrationPropertyDelete"
        comm.CommandType = System.Data.CommandType.StoredProcedure
        comm.Parameters.Add("@DomainRegistrationId", System.Data.SqlDbType.Int).Value = DomainRegistrationId_param
        comm.Parameters("@DomainRegistrationId").Direction = System.Data.ParameterDirection.Input
        ' The name is sent as VarChar. Whether "Color" and "color" match the same row is decided
        ' by the column collation on the server, not here.
        comm.Parameters.Add("@PropertyName", System.Data.SqlDbType.VarChar).Value = PropertyName_param
        comm.Parameters("@PropertyName").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        comm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue
        ' For example, a delete that removes one row sets RecordsAffected to 1, one that matches
        ' nothing sets it to 0, and a procedure with NOCOUNT ON sets it to -1 in both cases.
        RecordsAffected = comm.ExecuteNonQuery()
        ' A procedure that ends without an explicit RETURN statement gives 0, so a 0 here does not
        ' by itself show that a row was removed.
        Dim output As Integer = CType(comm.Parameters("@return").Value, Integer)
        If comm IsNot Nothing Then
            comm.Parameters.Clear()
            comm.Dispose()
        End If
        ' The caller gets both the code and the row count, and it must choose which one to trust,
        ' based on how the procedure is written.
        Return output
    End Function

    ''' <summary>
    ''' Reads one property by registration id and name. The reader is owned by the caller, as in
    ''' DomainRegistrationPropertiesGet.
    ''' </summary>
    Public Shared Function DomainRegistrationPropertyGet(ByRef Connection As System.Data.SqlClient.SqlConnection, ByVal DomainRegistrationId_param As Integer, ByVal PropertyName_param As String, ByRef dr As System.Data.IDataReader) As Integer
        ' The call is the same as DomainRegistrationPropertiesGet with an added name filter, so
        ' the same reader ownership and return-code rules apply.
        Dim comm As New System.Data.SqlClient.SqlCommand
        comm.Connection = Connection
        comm.CommandTimeout = COMMAND_TIMEOUT
        comm.CommandText = "DomainRegistrationPropertyGet"
        comm.CommandType = System.Data.CommandType.StoredProcedure
        comm.Parameters.Add("@DomainRegistrationId", System.Data.SqlDbType.Int).Value = DomainRegistrationId_param
        comm.Parameters("@DomainRegistrationId").Direction = System.Data.ParameterDirection.Input
        ' This name is VarChar, as in PropertyAdd and PropertyDelete, so a name stored through
        ' those methods is converted the same way when it is looked up here.
        comm.Parameters.Add("@PropertyName", System.Data.SqlDbType.VarChar).Value = PropertyName_param
        comm.Parameters("@PropertyName").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        comm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue
        ' The returned reader stays open after the command is disposed and must be closed by
        ' the caller.
        dr = BufferReader(comm.ExecuteReader(System.Data.CommandBehavior.Default))
        ' As in DomainRegistrationPropertiesGet, this code is only filled once the reader from
        ' ExecuteReader has been closed, so it relies on how BufferReader handles that reader.
        Dim output As Integer = CType(comm.Parameters("@return").Value, Integer)
        If comm IsNot Nothing Then
            comm.Parameters.Clear()
            comm.Dispose()
        End If
        ' If no row matches, whether the code or an empty result shows it is decided by the
        ' procedure. This method returns both without inspecting them.
        Return output
    End Function

    ''' <summary>
    ''' The original and new property names are sent as separate parameters, so one call can
    ''' carry two different names.
    ''' </summary>
    Public Shared Function DomainRegistrationPropertyUpdate(ByRef Connection As System.Data.SqlClient.SqlConnection, ByVal DomainRegistrationId_param As Integer, ByVal OriginalPropertyName_param As String, ByVal PropertyName_param As String, ByVal PropertyValue_param As String, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        ' Besides the two names, the new value and the modification stamp are sent on every call,
        ' so even a rename with no value change must pass the current value in
        ' PropertyValue_param.
        Dim comm As New System.Data.SqlClient.SqlCommand
        comm.Connection = Connection
        comm.CommandTimeout = COMMAND_TIMEOUT
        comm.CommandText = "DomainRegistrationPropertyUpdate"
        comm.CommandType = System.Data.CommandType.StoredProcedure
        comm.Parameters.Add("@DomainRegistrationId", System.Data.SqlDbType.Int).Value = DomainRegistrationId_param
        comm.Parameters("@DomainRegistrationId").Direction = System.Data.ParameterDirection.Input
        ' Both names are sent word for word and never compared here, so passing the same name
        ' twice simply sends two equal parameters.
        comm.Parameters.Add("@OriginalPropertyName", System.Data.SqlDbType.VarChar).Value = OriginalPropertyName_param
        comm.Parameters("@OriginalPropertyName").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@PropertyName", System.Data.SqlDbType.VarChar).Value = PropertyName_param
        comm.Parameters("@PropertyName").Direction = System.Data.ParameterDirection.Input
        ' The value goes as NVarChar, matching DomainRegistrationPropertyAdd, so Unicode text
        ' written by Add can be rewritten here without loss.
        comm.Parameters.Add("@PropertyValue", System.Data.SqlDbType.NVarChar).Value = PropertyValue_param
        comm.Parameters("@PropertyValue").Direction = System.Data.ParameterDirection.Input
        ' The stamp is passed unchanged as BigInt, just as CreationDate is in
        ' DomainRegistrationPropertyAdd, so both columns should share one unit.
        comm.Parameters.Add("@LastModifiedDate", System.Data.SqlDbType.BigInt).Value = LastModifiedDate_param
        comm.Parameters("@LastModifiedDate").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        comm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue
        ' A rename that matches no row by OriginalPropertyName returns normally here unless the
        ' procedure raises an error. RecordsAffected is then 0, or -1 under NOCOUNT.
        RecordsAffected = comm.ExecuteNonQuery()
        Dim output As Integer = CType(comm.Parameters("@return").Value, Integer)
        If comm IsNot Nothing Then
            comm.Parameters.Clear()
            comm.Dispose()
        End If
        ' The code is returned unchanged, and the procedure decides what each value means.
        Return output
    End Function

#End Region

#Region " DomainRegistration "

    ''' <summary>
    ''' Returns a reader over the registrations for one account. The caller must close it.
    ''' </summary>
    Public Shared Function DomainRegistrationsGet(ByRef Connection As System.Data.SqlClient.SqlConnection, ByVal AccountId_param As Integer, ByRef dr As System.Data.IDataReader) As Integer
        ' Only AccountId is sent. Any filtering by status or date happens inside the procedure,
        ' not in this method.
        Dim comm As New System.Data.SqlClient.SqlCommand
        comm.Connection = Connection
        comm.CommandTimeout = COMMAND_TIMEOUT
        comm.CommandText = "DomainRegistrationsGet"
        comm.CommandType = System.Data.CommandType.StoredProcedure
        comm.Parameters.Add("@AccountId", System.Data.SqlDbType.Int).Value = AccountId_param
        comm.Parameters("@AccountId").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        comm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue
        ' The reader goes to the caller. Closing it does not close Connection, because
        ' CommandBehavior.Default is used rather than CloseConnection.
        dr = BufferReader(comm.ExecuteReader(System.Data.CommandBehavior.Default))
        ' The code is read after BufferReader returns, so it depends on that reader having been
        ' closed, as described for DomainRegistrationPropertiesGet.
        Dim output As Integer = CType(comm.Parameters("@return").Value, Integer)
        If comm IsNot Nothing Then
            comm.Parameters.Clear()
            comm.Dispose()
        End If
        Return output
    End Function

    ''' <summary>
    ''' Every field is sent on each call, with no way to send only the changed ones. Callers
    ''' must pass current values for the fields they do not mean to change.
    ''' </summary>
    Public Shared Function DomainRegistrationUpdate(ByRef Connection As System.Data.SqlClient.SqlConnection, ByVal DomainRegistrationId_param As Integer, ByVal AccountId_param As Integer, ByVal Status_param As Integer, ByVal IsAutoRenewed_param As Boolean, ByVal DomainRenewalExtPeriodId_param As Integer, ByVal DomainName_param As String, ByVal RegistrationDate_param As Long, ByVal ExpiryDate_param As Long, ByVal IsPropertiesUpdated_param As Boolean, ByVal ExtraInfo_param As String, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        ' Twelve values follow the connection. Several neighbours share a type (five Integers,
        ' three Longs, two Booleans), so a swap between neighbours of the same type compiles and
        ' sends the wrong value without any error.
        Dim comm As New System.Data.SqlClient.SqlCommand
        comm.Connection = Connection
        comm.CommandTimeout = COMMAND_TIMEOUT
        comm.CommandText = "DomainRegistrationUpdate"
        comm.CommandType = System.Data.CommandType.StoredProcedure
        comm.Parameters.Add("@DomainRegistrationId", System.Data.SqlDbType.Int).Value = DomainRegistrationId_param
        comm.Parameters("@DomainRegistrationId").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@AccountId", System.Data.SqlDbType.Int).Value = AccountId_param
        comm.Parameters("@AccountId").Direction = System.Data.ParameterDirection.Input
        ' Status is sent as a plain Int with no range check, so any Integer reaches the procedure
        ' even if it matches no defined status.
        comm.Parameters.Add("@Status", System.Data.SqlDbType.Int).Value = Status_param
        comm.Parameters("@Status").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@IsAutoRenewed", System.Data.SqlDbType.Bit).Value = IsAutoRenewed_param
        comm.Parameters("@IsAutoRenewed").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@DomainRenewalExtPeriodId", System.Data.SqlDbType.Int).Value = DomainRenewalExtPeriodId_param
        comm.Parameters("@DomainRenewalExtPeriodId").Direction = System.Data.ParameterDirection.Input
        ' DomainName is VarChar, so characters outside the database code page are replaced during
        ' conversion. A Unicode name is stored intact only if it is passed in an ASCII form.
        comm.Parameters.Add("@DomainName", System.Data.SqlDbType.VarChar).Value = DomainName_param
        comm.Parameters("@DomainName").Direction = System.Data.ParameterDirection.Input
        ' RegistrationDate and ExpiryDate are passed without being compared. An expiry earlier
        ' than the registration reaches the procedure unchanged.
        comm.Parameters.Add("@RegistrationDate", System.Data.SqlDbType.BigInt).Value = RegistrationDate_param
        comm.Parameters("@RegistrationDate").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@ExpiryDate", System.Data.SqlDbType.BigInt).Value = ExpiryDate_param
        comm.Parameters("@ExpiryDate").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@IsPropertiesUpdated", System.Data.SqlDbType.Bit).Value = IsPropertiesUpdated_param
        comm.Parameters("@IsPropertiesUpdated").Direction = System.Data.ParameterDirection.Input
        ' ExtraInfo is VarChar with no size set, so the length comes from the value. Text longer
        ' than the procedure's declared parameter is cut off there without an error.
        comm.Parameters.Add("@ExtraInfo", System.Data.SqlDbType.VarChar).Value = ExtraInfo_param
        comm.Parameters("@ExtraInfo").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@LastModifiedDate", System.Data.SqlDbType.BigInt).Value = LastModifiedDate_param
        comm.Parameters("@LastModifiedDate").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        comm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue
        ' The update is all-or-nothing at the procedure level. Because every field is sent, a
        ' stale value read by the caller overwrites a newer one stored by someone else, unless the
        ' procedure checks LastModifiedDate.
        RecordsAffected = comm.ExecuteNonQuery()
        Dim output As Integer = CType(comm.Parameters("@return").Value, Integer)
        If comm IsNot Nothing Then
            comm.Parameters.Clear()
            comm.Dispose()
        End If
        Return output
    End Function

    ''' <summary>
    ''' Links a registration to an account with its ext id, status, auto-renew flag, both period
    ''' ids and creation date.
    ''' </summary>
    Public Shared Function DomainRegistration_AccountAdd(ByRef Connection As System.Data.SqlClient.SqlConnection, ByVal DomainRegistrationId_param As Integer, ByVal AccountId_param As Integer, ByVal DomainRegistrationExtId_param As Integer, ByVal Status_param As Integer, ByVal IsAutoRenewed_param As Boolean, ByVal DomainRegistrationExtPeriodId_param As Integer, ByVal DomainRenewalExtPeriodId_param As Integer, ByVal CreationDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        ' The argument order matches DomainRegistration_AccountUpdate, apart from the date, so
        ' code that builds one call can be reused for the other.
        Dim comm As New System.Data.SqlClient.SqlCommand
        comm.Connection = Connection
        comm.CommandTimeout = COMMAND_TIMEOUT
        comm.CommandText = "DomainRegistration_AccountAdd"
        comm.CommandType = System.Data.CommandType.StoredProcedure
        comm.Parameters.Add("@DomainRegistrationId", System.Data.SqlDbType.Int).Value = DomainRegistrationId_param
        comm.Parameters("@DomainRegistrationId").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@AccountId", System.Data.SqlDbType.Int).Value = AccountId_param
        comm.Parameters("@AccountId").Direction = System.Data.ParameterDirection.Input
        ' The ext id is a separate Integer from DomainRegistrationId. Both are sent as given, and
        ' nothing here checks that they belong together.
        comm.Parameters.Add("@DomainRegistrationExtId", System.Data.SqlDbType.Int).Value = DomainRegistrationExtId_param
        comm.Parameters("@DomainRegistrationExtId").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@Status", System.Data.SqlDbType.Int).Value = Status_param
        comm.Parameters("@Status").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@IsAutoRenewed", System.Data.SqlDbType.Bit).Value = IsAutoRenewed_param
        comm.Parameters("@IsAutoRenewed").Direction = System.Data.ParameterDirection.Input
        ' The registration period id and the renewal period id are neighbouring Integers. Passing
        ' them in the wrong order compiles and stores each in the other's column.
        comm.Parameters.Add("@DomainRegistrationExtPeriodId", System.Data.SqlDbType.Int).Value = DomainRegistrationExtPeriodId_param
        comm.Parameters("@DomainRegistrationExtPeriodId").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@DomainRenewalExtPeriodId", System.Data.SqlDbType.Int).Value = DomainRenewalExtPeriodId_param
        comm.Parameters("@DomainRenewalExtPeriodId").Direction = System.Data.ParameterDirection.Input
        ' The creation stamp comes from the caller, as in DomainRegistrationPropertyAdd, and is
        ' stored without conversion.
        comm.Parameters.Add("@CreationDate", System.Data.SqlDbType.BigInt).Value = CreationDate_param
        comm.Parameters("@CreationDate").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        comm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue
        ' A second add for a registration and account pair that is already linked is handled only
        ' by the procedure. It shows up here as a SqlException or a return code.
        RecordsAffected = comm.ExecuteNonQuery()
        Dim output As Integer = CType(comm.Parameters("@return").Value, Integer)
        If comm IsNot Nothing Then
            comm.Parameters.Clear()
            comm.Dispose()
        End If
        ' The code is returned unchanged, and RecordsAffected carries the row count out.
        Return output
    End Function

    ''' <summary>
    ''' AccountId comes before DomainRegistrationId here, the reverse of the other
    ''' DomainRegistration_Account methods. Both are Integer, so swapped arguments compile
    ''' without any warning.
    ''' </summary>
    Public Shared Function DomainRegistration_AccountCreateParent(ByRef Connection As System.Data.SqlClient.SqlConnection, ByVal AccountId_param As Integer, ByVal DomainRegistrationId_param As Integer, ByVal CreationDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        ' Only the two ids and a creation date are sent. Status, the period ids and the auto-renew
        ' flag that DomainRegistration_AccountAdd takes are not passed, so their values come from
        ' the procedure alone.
        Dim comm As New System.Data.SqlClient.SqlCommand
        comm.Connection = Connection
        comm.CommandTimeout = COMMAND_TIMEOUT
        comm.CommandText = "DomainRegistration_AccountCreateParent"
        comm.CommandType = System.Data.CommandType.StoredProcedure
        ' Parameters are bound by name, so the order of these Add calls does not matter to SQL
        ' Server. The VB argument order of this method still does, because callers pass arguments
        ' by position.
        comm.Parameters.Add("@AccountId", System.Data.SqlDbType.Int).Value = AccountId_param
        comm.Parameters("@AccountId").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@DomainRegistrationId", System.Data.SqlDbType.Int).Value = DomainRegistrationId_param
        comm.Parameters("@DomainRegistrationId").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@CreationDate", System.Data.SqlDbType.BigInt).Value = CreationDate_param
        comm.Parameters("@CreationDate").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        comm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue
        ' If the procedure inserts more than one row, for example one link plus a trigger-written
        ' row, RecordsAffected shows the total, such as 2.
        RecordsAffected = comm.ExecuteNonQuery()
        Dim output As Integer = CType(comm.Parameters("@return").Value, Integer)
        If comm IsNot Nothing Then
            comm.Parameters.Clear()
            comm.Dispose()
        End If
        Return output
    End Function

    ''' <summary>
    ''' Removes the link between one registration and one account. Both ids are required.
    ''' </summary>
    Public Shared Function DomainRegistration_AccountDelete(ByRef Connection As System.Data.SqlClient.SqlConnection, ByVal DomainRegistrationId_param As Integer, ByVal AccountId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        ' DomainRegistrationId comes first here, unlike DomainRegistration_AccountCreateParent. A
        ' caller that switches between the two must reorder its arguments.
        Dim comm As New System.Data.SqlClient.SqlCommand
        comm.Connection = Connection
        comm.CommandTimeout = COMMAND_TIMEOUT
        comm.CommandText = "DomainRegistration_AccountDelete"
        comm.CommandType = System.Data.CommandType.StoredProcedure
        comm.Parameters.Add("@DomainRegistrationId", System.Data.SqlDbType.Int).Value = DomainRegistrationId_param
        comm.Parameters("@DomainRegistrationId").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@AccountId", System.Data.SqlDbType.Int).Value = AccountId_param
        comm.Parameters("@AccountId").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        comm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue
        ' Deleting a pair that is not linked returns normally unless the procedure raises an
        ' error. RecordsAffected is then 0, or -1 under NOCOUNT.
        RecordsAffected = comm.ExecuteNonQuery()
        Dim output As Integer = CType(comm.Parameters("@return").Value, Integer)
        If comm IsNot Nothing Then
            comm.Parameters.Clear()
            comm.Dispose()
        End If
        ' The code is returned unchanged for the caller to interpret.
        Return output
    End Function

    ''' <summary>
    ''' Returns a reader for one registration and account pair. The caller must close it.
    ''' </summary>
    Public Shared Function DomainRegistration_AccountGet(ByRef Connection As System.Data.SqlClient.SqlConnection, ByVal DomainRegistrationId_param As Integer, ByVal AccountId_param As Integer, ByRef dr As System.Data.IDataReader) As Integer
        ' Both ids must be passed in this order (registration first, then account) to match
        ' DomainRegistration_AccountDelete and DomainRegistration_AccountAdd.
        Dim comm As New System.Data.SqlClient.SqlCommand
        comm.Connection = Connection
        comm.CommandTimeout = COMMAND_TIMEOUT
        comm.CommandText = "DomainRegistration_AccountGet"
        comm.CommandType = System.Data.CommandType.StoredProcedure
        comm.Parameters.Add("@DomainRegistrationId", System.Data.SqlDbType.Int).Value = DomainRegistrationId_param
        comm.Parameters("@DomainRegistrationId").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@AccountId", System.Data.SqlDbType.Int).Value = AccountId_param
        comm.Parameters("@AccountId").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        comm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue
        ' Disposing the command below leaves this reader open for the caller.
        dr = BufferReader(comm.ExecuteReader(System.Data.CommandBehavior.Default))
        ' This code is read after the reader has been handed to BufferReader, so it relies on that
        ' reader being closed by then.
        Dim output As Integer = CType(comm.Parameters("@return").Value, Integer)
        If comm IsNot Nothing Then
            comm.Parameters.Clear()
            comm.Dispose()
        End If
        ' If ExecuteReader throws, dr keeps whatever the caller passed, and no code is returned.
        Return output
    End Function

    ''' <summary>
    ''' Returns a reader for one account. The caller owns it and must close it.
    ''' </summary>
    Public Shared Function DomainRegistration_AccountsGet(ByRef Connection As System.Data.SqlClient.SqlConnection, ByVal AccountId_param As Integer, ByRef dr As System.Data.IDataReader) As Integer
        ' This is the same call as DomainRegistrationsGet but against
        ' DomainRegistration_AccountsGet. The only input is AccountId, so which rows come back is
        ' decided by that procedure.
        Dim comm As New System.Data.SqlClient.SqlCommand
        comm.Connection = Connection
        comm.CommandTimeout = COMMAND_TIMEOUT
        comm.CommandText = "DomainRegistration_AccountsGet"
        comm.CommandType = System.Data.CommandType.StoredProcedure
        comm.Parameters.Add("@AccountId", System.Data.SqlDbType.Int).Value = AccountId_param
        comm.Parameters("@AccountId").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        comm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue
        ' The reader handed back through dr must be closed by the caller. While it is open, other
        ' commands on the same connection fail unless MARS is enabled.
        dr = BufferReader(comm.ExecuteReader(System.Data.CommandBehavior.Default))
        ' The code is read only after BufferReader has dealt with the reader, as in the other
        ' reader-returning methods here.
        Dim output As Integer = CType(comm.Parameters("@return").Value, Integer)
        If comm IsNot Nothing Then
            comm.Parameters.Clear()
            comm.Dispose()
        End If
        Return output
    End Function

    ''' <summary>
    ''' Takes the same fields as DomainRegistration_AccountAdd, with LastModifiedDate in place
    ''' of CreationDate and in the same argument order.
    ''' </summary>
    Public Shared Function DomainRegistration_AccountUpdate(ByRef Connection As System.Data.SqlClient.SqlConnection, ByVal DomainRegistrationId_param As Integer, ByVal AccountId_param As Integer, ByVal DomainRegistrationExtId_param As Integer, ByVal Status_param As Integer, ByVal IsAutoRenewed_param As Boolean, ByVal DomainRegistrationExtPeriodId_param As Integer, ByVal DomainRenewalExtPeriodId_param As Integer, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        ' The arguments are the same as in DomainRegistration_AccountAdd, with the last Long
        ' holding the modification stamp. The same swap hazards between neighbouring Integers
        ' apply.
        Dim comm As New System.Data.SqlClient.SqlCommand
        comm.Connection = Connection
        comm.CommandTimeout = COMMAND_TIMEOUT
        comm.CommandText = "DomainRegistration_AccountUpdate"
        comm.CommandType = System.Data.CommandType.StoredProcedure
        comm.Parameters.Add("@DomainRegistrationId", System.Data.SqlDbType.Int).Value = DomainRegistrationId_param
        comm.Parameters("@DomainRegistrationId").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@AccountId", System.Data.SqlDbType.Int).Value = AccountId_param
        comm.Parameters("@AccountId").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@DomainRegistrationExtId", System.Data.SqlDbType.Int).Value = DomainRegistrationExtId_param
        comm.Parameters("@DomainRegistrationExtId").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@Status", System.Data.SqlDbType.Int).Value = Status_param
        comm.Parameters("@Status").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@IsAutoRenewed", System.Data.SqlDbType.Bit).Value = IsAutoRenewed_param
        comm.Parameters("@IsAutoRenewed").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@DomainRegistrationExtPeriodId", System.Data.SqlDbType.Int).Value = DomainRegistrationExtPeriodId_param
        comm.Parameters("@DomainRegistrationExtPeriodId").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@DomainRenewalExtPeriodId", System.Data.SqlDbType.Int).Value = DomainRenewalExtPeriodId_param
        comm.Parameters("@DomainRenewalExtPeriodId").Direction = System.Data.ParameterDirection.Input
        ' Only LastModifiedDate is sent, not CreationDate, so the stored creation stamp is left to
        ' the procedure.
        comm.Parameters.Add("@LastModifiedDate", System.Data.SqlDbType.BigInt).Value = LastModifiedDate_param
        comm.Parameters("@LastModifiedDate").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        comm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue
        ' An update that matches no linked pair returns normally unless the procedure raises an
        ' error. Check RecordsAffected or the code to find out.
        RecordsAffected = comm.ExecuteNonQuery()
        Dim output As Integer = CType(comm.Parameters("@return").Value, Integer)
        If comm IsNot Nothing Then
            comm.Parameters.Clear()
            comm.Dispose()
        End If
        Return output
    End Function

#End Region

#Region " ExtraFeature "

    ''' <summary>
    ''' Grants one extra feature to one account role, stamped with its creation date.
    ''' </summary>
    Public Shared Function ExtraFeatureAccountRoleAdd(ByRef Connection As System.Data.SqlClient.SqlConnection, ByVal ExtraFeatureId_param As Integer, ByVal AccountRoleId_param As Integer, ByVal CreationDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        ' ExtraFeatureId and AccountRoleId are neighbouring Integers. Passing them in the wrong
        ' order compiles and grants a different pairing.
        Dim comm As New System.Data.SqlClient.SqlCommand
        comm.Connection = Connection
        comm.CommandTimeout = COMMAND_TIMEOUT
        comm.CommandText = "ExtraFeatureAccountRoleAdd"
        comm.CommandType = System.Data.CommandType.StoredProcedure
        comm.Parameters.Add("@ExtraFeatureId", System.Data.SqlDbType.Int).Value = ExtraFeatureId_param
        comm.Parameters("@ExtraFeatureId").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@AccountRoleId", System.Data.SqlDbType.Int).Value = AccountRoleId_param
        comm.Parameters("@AccountRoleId").Direction = System.Data.ParameterDirection.Input
        ' The creation stamp is passed unchanged as BigInt, as in the other add methods in this
        ' file.
        comm.Parameters.Add("@CreationDate", System.Data.SqlDbType.BigInt).Value = CreationDate_param
        comm.Parameters("@CreationDate").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        comm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue
        ' Granting a pair that already exists is handled only by the procedure. It surfaces here
        ' as a SqlException or as the return code.
        RecordsAffected = comm.ExecuteNonQuery()
        Dim output As Integer = CType(comm.Parameters("@return").Value, Integer)
        If comm IsNot Nothing Then
            comm.Parameters.Clear()
            comm.Dispose()
        End If
        Return output
    End Function

    ''' <summary>
    ''' Removes that grant, using the same argument order as ExtraFeatureAccountRoleAdd.
    ''' </summary>
    Public Shared Function ExtraFeatureAccountRoleDelete(ByRef Connection As System.Data.SqlClient.SqlConnection, ByVal ExtraFeatureId_param As Integer, ByVal AccountRoleId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        ' The same two ids as in ExtraFeatureAccountRoleAdd are sent, and no date is needed to
        ' identify the grant.
        Dim comm As New System.Data.SqlClient.SqlCommand
        comm.Connection = Connection
        comm.CommandTimeout = COMMAND_TIMEOUT
        comm.CommandText = "ExtraFeatureAccountRoleDelete"
        comm.CommandType = System.Data.CommandType.StoredProcedure
        comm.Parameters.Add("@ExtraFeatureId", System.Data.SqlDbType.Int).Value = ExtraFeatureId_param
        comm.Parameters("@ExtraFeatureId").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@AccountRoleId", System.Data.SqlDbType.Int).Value = AccountRoleId_param
        comm.Parameters("@AccountRoleId").Direction = System.Data.ParameterDirection.Input
        comm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        comm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue
        ' Removing a grant that does not exist gives RecordsAffected 0 (or -1 under NOCOUNT) and
        ' no exception, unless the procedure raises one.
        RecordsAffected = comm.ExecuteNonQuery()
        Dim output As Integer = CType(comm.Parameters("@return").Value, Integer)
        If comm IsNot Nothing Then
            comm.Parameters.Clear()
            comm.Dispose()
        End If
        ' The code is returned unchanged, and its meaning is set by ExtraFeatureAccountRoleDelete
        ' on the server.
        Return output
    End Function

#End Region

End Class
