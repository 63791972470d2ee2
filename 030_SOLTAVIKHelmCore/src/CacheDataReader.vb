''' <summary>
''' One consumer's reader over a shared CacheDataReaderInt. Each instance keeps its own row cursor,
''' so several callers can walk the same cached result: the first one reads from the database
''' reader and fills the cache, later ones read the rows the cache holds. Values are read by column
''' index or name; members that need the database reader's schema are not available.
''' </summary>
Public Class CacheDataReader
    Implements IDataReader

    ''' <summary>
    ''' Shared with every other CacheDataReader over the same cached result; all row data and the
    ''' database reader live there.
    ''' </summary>
    Private ReadOnly _inner As CacheDataReaderInt
    ''' <summary>
    ''' This reader's own row cursor, starting at -1, passed to the shared reader on each Read,
    ''' Close and value lookup so each consumer moves through the rows independently.
    ''' </summary>
    Private _field As Integer = -1
    ''' <summary>
    ''' Tracks only this reader's Close; IsClosed does not consult the shared reader's own state.
    ''' </summary>
    Private _closed As Boolean = False

    Public Sub New(ByVal inner As CacheDataReaderInt)
        _inner = inner
    End Sub

    Public Function Read() As Boolean Implements IDataReader.Read
        Return _inner.Read(_field)
    End Function

    ''' <summary>
    ''' Passes the cursor so the shared reader knows which consumer closed; _closed is set
    ''' afterwards, so if the inner Close throws, IsClosed stays False.
    ''' </summary>
    Public Sub Close() Implements IDataReader.Close
        _inner.Close(_field)
        _closed = True
    End Sub

    ''' <summary>
    ''' Dispose is just Close, so disposing after closing calls the shared reader's Close again with
    ''' the same cursor.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub

    Default Public ReadOnly Property Item(ByVal i As Integer) As Object Implements IDataRecord.Item
        Get
            Return _inner.Item(_field, i)
        End Get
    End Property

    ''' <summary>
    ''' Name lookup is left to the shared reader, even though GetOrdinal and GetName here throw.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal name As String) As Object Implements IDataRecord.Item
        Get
            Return _inner.Item(_field, name)
        End Get
    End Property

    ''' <summary>
    ''' Comes from the shared reader, so it is the same for every consumer.
    ''' </summary>
    Public ReadOnly Property FieldCount() As Integer Implements IDataRecord.FieldCount
        Get
            Return _inner.FieldCount
        End Get
    End Property

    Public ReadOnly Property RecordsAffected() As Integer Implements IDataReader.RecordsAffected
        Get
            Return _inner.RecordsAffected
        End Get
    End Property

    Public ReadOnly Property IsClosed() As Boolean Implements IDataReader.IsClosed
        Get
            Return _closed
        End Get
    End Property

    ''' <summary>
    ''' The cache holds one flat result set: Depth is always 0 and NextResult always False, so a
    ''' loop over NextResult ends after the first set.
    ''' </summary>
    Public ReadOnly Property Depth() As Integer Implements IDataReader.Depth
        Get
            Return 0
        End Get
    End Property

    Public Function NextResult() As Boolean Implements IDataReader.NextResult
        Return False
    End Function

    Public Function GetValue(ByVal i As Integer) As Object Implements IDataRecord.GetValue
        Return Item(i)
    End Function

    ''' <summary>
    ''' Nothing counts as null as well as DBNull, the same rule as Common.ConvertDBNullToNull.
    ''' </summary>
    Public Function IsDBNull(ByVal i As Integer) As Boolean Implements IDataRecord.IsDBNull
        Return Item(i) Is Nothing OrElse TypeOf Item(i) Is DBNull
    End Function

    ''' <summary>
    ''' The typed getters convert with Convert rather than cast, so the stored type need not match:
    ''' a Decimal 2.5 read by GetInt32 gives 2, and DBNull throws InvalidCastException.
    ''' </summary>
    Public Function GetBoolean(ByVal i As Integer) As Boolean Implements IDataRecord.GetBoolean
        Return Convert.ToBoolean(Item(i))
    End Function

    Public Function GetByte(ByVal i As Integer) As Byte Implements IDataRecord.GetByte
        Return Convert.ToByte(Item(i))
    End Function

    Public Function GetChar(ByVal i As Integer) As Char Implements IDataRecord.GetChar
        Return Convert.ToChar(Item(i))
    End Function

    Public Function GetDateTime(ByVal i As Integer) As Date Implements IDataRecord.GetDateTime
        Return Convert.ToDateTime(Item(i))
    End Function

    Public Function GetDecimal(ByVal i As Integer) As Decimal Implements IDataRecord.GetDecimal
        Return Convert.ToDecimal(Item(i))
    End Function

    Public Function GetDouble(ByVal i As Integer) As Double Implements IDataRecord.GetDouble
        Return Convert.ToDouble(Item(i))
    End Function

    Public Function GetFloat(ByVal i As Integer) As Single Implements IDataRecord.GetFloat
        Return Convert.ToSingle(Item(i))
    End Function

    ''' <summary>
    ''' A cast, not a conversion: a Guid stored as a string throws InvalidCastException.
    ''' </summary>
    Public Function GetGuid(ByVal i As Integer) As Guid Implements IDataRecord.GetGuid
        Return DirectCast(Item(i), Guid)
    End Function

    Public Function GetInt16(ByVal i As Integer) As Short Implements IDataRecord.GetInt16
        Return Convert.ToInt16(Item(i))
    End Function

    Public Function GetInt32(ByVal i As Integer) As Integer Implements IDataRecord.GetInt32
        Return Convert.ToInt32(Item(i))
    End Function

    Public Function GetInt64(ByVal i As Integer) As Long Implements IDataRecord.GetInt64
        Return Convert.ToInt64(Item(i))
    End Function

    ''' <summary>
    ''' Unlike the numeric getters, Convert.ToString turns DBNull into an empty string instead of
    ''' throwing.
    ''' </summary>
    Public Function GetString(ByVal i As Integer) As String Implements IDataRecord.GetString
        Return Convert.ToString(Item(i))
    End Function

    ''' <summary>
    ''' The cache does not keep column names or schema, so these members throw
    ''' NotSupportedException; read columns by index or by name through Item.
    ''' </summary>
    Public Function GetName(ByVal i As Integer) As String Implements IDataRecord.GetName
        Throw New NotSupportedException("A cached reader keeps no column names.")
    End Function

    Public Function GetOrdinal(ByVal name As String) As Integer Implements IDataRecord.GetOrdinal
        Throw New NotSupportedException("A cached reader keeps no column names.")
    End Function

    Public Function GetDataTypeName(ByVal i As Integer) As String Implements IDataRecord.GetDataTypeName
        Throw New NotSupportedException("A cached reader keeps no schema.")
    End Function

    Public Function GetFieldType(ByVal i As Integer) As Type Implements IDataRecord.GetFieldType
        Throw New NotSupportedException("A cached reader keeps no schema.")
    End Function

    Public Function GetSchemaTable() As DataTable Implements IDataReader.GetSchemaTable
        Throw New NotSupportedException("A cached reader keeps no schema.")
    End Function

    ''' <summary>
    ''' Bulk and streaming reads also throw; fetch each column through Item or a typed getter
    ''' instead.
    ''' </summary>
    Public Function GetValues(ByVal values() As Object) As Integer Implements IDataRecord.GetValues
        Throw New NotSupportedException("A cached reader is read by column.")
    End Function

    Public Function GetBytes(ByVal i As Integer, ByVal fieldOffset As Long, ByVal buffer() As Byte, ByVal bufferoffset As Integer, ByVal length As Integer) As Long Implements IDataRecord.GetBytes
        Throw New NotSupportedException("A cached reader is read by column.")
    End Function

    Public Function GetChars(ByVal i As Integer, ByVal fieldoffset As Long, ByVal buffer() As Char, ByVal bufferoffset As Integer, ByVal length As Integer) As Long Implements IDataRecord.GetChars
        Throw New NotSupportedException("A cached reader is read by column.")
    End Function

    Public Function GetData(ByVal i As Integer) As IDataReader Implements IDataRecord.GetData
        Throw New NotSupportedException("A cached reader is read by column.")
    End Function

End Class
