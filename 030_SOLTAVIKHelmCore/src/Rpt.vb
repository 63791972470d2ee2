' Runs a named stored procedure with start and end bounds plus one caller-named integer parameter,
' and returns a live data reader over its result. The connection opens here but is bound to the
' reader through CommandBehavior.CloseConnection, so the connection's lifetime ends when the
' caller closes the reader.
Imports System.Data
Imports System.Data.SqlClient
Imports SOLTAVIK.Helm.Core.Data

Public Class Rpt

#Region "Data Functions"

   Public Shared Function RunReport(ByVal Name As String, ByVal ParamName As String, ByVal ParamValue As Integer, ByVal StartDate As Long, ByVal EndDate As Long) As IDataReader
      Dim SqlConn As New SqlConnection(HelmData.GetInstance.GetConnStr())
      Dim SqlComm As New SqlCommand

      SqlComm.Connection = SqlConn
      SqlComm.CommandText = Name
      SqlComm.CommandType = CommandType.StoredProcedure

      SqlComm.Parameters.Add("StartDate", SqlDbType.BigInt).Value = StartDate
      SqlComm.Parameters("StartDate").Direction = ParameterDirection.Input

      SqlComm.Parameters.Add("EndDate", SqlDbType.BigInt).Value = EndDate
      SqlComm.Parameters("StartDate").Direction = ParameterDirection.Input

      SqlComm.Parameters.Add(ParamName, SqlDbType.Int).Value = ParamValue
      SqlComm.Parameters(ParamName).Direction = ParameterDirection.Input

      SqlConn.Open()

      ' The caller must read and close the reader; closing it also closes SqlConn.
      Dim Reader As IDataReader = Nothing
      Try
         ' If execution fails, no reader exists to close the connection, so the connection is
         ' disposed before the exception is rethrown.
         Reader = SqlComm.ExecuteReader(CommandBehavior.CloseConnection)
      Catch
         SqlConn.Dispose()
         Throw
      End Try

      ' Clearing the parameters and disposing the command does not affect the reader that is
      ' already open.
      If Not SqlComm Is Nothing Then
         SqlComm.Parameters.Clear()
         SqlComm.Dispose()
      End If

      Return Reader
   End Function

#End Region

End Class
