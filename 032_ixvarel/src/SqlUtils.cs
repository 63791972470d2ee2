/*
 * Static SQL Server helpers that escape connection-string values, decide whether a host name
 * points at the local machine, normalize host names, and read server properties or file catalogs
 * through a caller-supplied open SqlConnection. The methods share no state and can be called in
 * any order.
 */
using System;
using System.Linq;
using System.Text;
using System.Data;
using System.Data.SqlClient;


using ixvarel.Logger;

namespace ixvarel
{
  public class SqlUtils
  {
    /// <summary>
    /// Escapes backslashes and semicolons inside a connection string
    /// </summary>
    public static string escapeConString(string arg)
    {
      if (arg == null)
      {
        return arg;
      }
      // Backslashes are doubled first so the backslashes added before semicolons are not doubled
      // again, e.g. a;b\c becomes a\;b\\c.
      return arg.Replace(@"\", @"\\").Replace(";", @"\;");
    }

    public static bool IsLocalhostMSSQL(string hostName)
    {
      // Drops a named instance, so srv\INST becomes srv; a null hostName throws here.
      string host = hostName.IndexOf('\\') > -1 ? hostName.Substring(0, hostName.IndexOf('\\')) : hostName;

      // Remove port number
      if (host.Contains(","))
      {
        host = host.Substring(0, host.IndexOf(','));
      }

      // An empty host comes from input such as \INST; ".", "" and "(local)" (any case) count as
      // local without asking ConnectionParameters.
      if (host == "." || host == "" || String.Compare(host, "(local)", true) == 0)
      {
        return true;
      }

      return ConnectionParameters.IsLocalhost(host);
    }

    public static string PrepareMsSqlHostName(string hostName)
    {
      if (hostName == null || hostName == "")
      {
        hostName = "localhost";
      }
      // A leading backslash gets a dot, so \INST becomes .\INST.
      if (hostName.IndexOf('\\') == 0)
      {
        hostName = "." + hostName;
      }
      return hostName;
    }

    public static bool IsFileExistsInRemoteSql(SqlConnection con, string path, bool useMssql2kCompatibilityMode)
    {
      SqlCommand cmd = con.CreateCommand();

      // Compatibility mode queries the older sysaltfiles view and its filename column.
      if (useMssql2kCompatibilityMode)
      {
        cmd.CommandText = "select name from master.dbo.sysaltfiles where filename = @path";
      }
      else
      {
        cmd.CommandText = "select name from master.sys.master_files where physical_name = @path";
      }
      // A null path is sent as SQL NULL, which matches no row, so the result is false.
      cmd.Parameters.AddWithValue("@path", (object)path ?? DBNull.Value);

      using (SqlDataReader rs = cmd.ExecuteReader())
      {
        return rs.Read();
      }
    }

    public static string GetMsSqlInstanceName(SqlConnection con)
    {
      string result = null;
      string query = "SELECT SERVERPROPERTY('InstanceName')";

      SqlCommand cmd = new SqlCommand(query, con);

      SqlDataReader rs = cmd.ExecuteReader();

      // Keeps the last row's value; stays null when no row comes back or the property is NULL, as
      // InstanceName is for a default instance.
      while (rs.Read())
      {
        result = (rs.IsDBNull(0)) ? null : rs.GetString(0);
      }

      rs.Close();

      return result;
    }

    public static string GetMsSqlVersion(SqlConnection con)
    {
      string result = null;
      string query = "SELECT SERVERPROPERTY('ProductVersion')";

      SqlCommand cmd = new SqlCommand(query, con);

      SqlDataReader rs = cmd.ExecuteReader();

      while (rs.Read())
      {
        result = (rs.IsDBNull(0)) ? null : rs.GetString(0);
      }

      rs.Close();

      return result;
    }

    public static string FixPathStructure(string path)
    {
      if (path == null)
      {
        return null;
      }
      // Collapses each doubled backslash to one, e.g. C:\\data becomes C:\data.
      return path.Replace(@"\\", @"\");
    }
  }
}
