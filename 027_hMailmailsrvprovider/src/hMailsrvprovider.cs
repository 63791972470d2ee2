/*
 * Backs up mailboxes from a mail server that is driven through a COM object. The object is created
 * from the ProgID returned by getClassName, and every call on it goes through late-bound
 * reflection. getMailAccount finds an account by walking the server's domains. DoBackupMessages
 * then copies each message body and adds IMAP folder paths and flags that loadMessageFlags reads
 * straight from the server's own database. The connection settings for that database come from an
 * INI file found next to the data directory, which is located through the registry. The COM
 * instance, the cached database connection and the cached data path are shared by all these
 * methods, and doInit and CloseObjects reset them.
 */
using System;
using System.IO;
using System.Reflection;
using System.Collections;
using Microsoft.Win32;
using Legacy.Kernel;
using System.Data;
using System.Data.SqlClient;
using MySqlClient;
using MailMsgMigrMng;

namespace hMailmailsrvprovider
{
  /// <summary>
  /// Summary description for hMailsrvprovider.
  /// </summary>
  public abstract class hMailsrvprovider : MailSrvProvider
  {
    /// <summary>
    /// The live COM instance. It is null when the ProgID is not registered, and Installed reports
    /// on it.
    /// </summary>
    object m_hmailApp = null;
    /// <summary>
    /// When true, CloseObjects calls restartService once and clears the flag.
    /// </summary>
    bool	m_wasRestore = false;
    /// <summary>
    /// Message of the last failed ItemByAddress call, kept so that an identical repeated failure is
    /// not logged again.
    /// </summary>
    string lastErrorMessageFromItemByAddress;
    /// <summary>
    /// Data directory cached after the first successful lookup. reconnect does not clear it, so it
    /// is resolved only once per instance.
    /// </summary>
    private string m_datapath = null;

    /// <summary>
    /// Opened lazily by getDbConnection, and disposed by doInit and CloseObjects.
    /// </summary>
    IDbConnection m_connection;

    /// <summary>
    /// ProgID used both to create the COM object and as the registry key under HKEY_CLASSES_ROOT in
    /// doGetDataPath.
    /// </summary>
    protected abstract string getClassName();
    protected abstract void restartService();

    public hMailsrvprovider(MailSrvProviderFlags MailSrvProviderFlags):base(MailSrvProviderFlags)
    {
      // reconnect swallows every error, so construction succeeds even when the server is absent,
      // and Installed is then false.
      reconnect();
    }

    #region Properties

    /// <summary>
    /// Probes the instance before returning it. If the probe fails, including when the instance is
    /// null, it reruns doInit, which may throw. It returns null if the ProgID is no longer
    /// registered.
    /// </summary>
    protected object mailApp
    {
      get
      {
        try
        {
          checkMailObject(m_hmailApp);
        }
        catch(Exception ex)
        {
          MailLogger.IgnoreError(ex);
          doInit();
        }
        return m_hmailApp;
      }
    }

    protected virtual void checkMailObject(object hmailApp)
    {
      // Any exception from this read marks the object as dead to the mailApp getter.
      hmailApp.GetType().InvokeMember("Version",BindingFlags.GetProperty,null,hmailApp,null);
    }

    /// <summary>
    /// Reflects only the result of the last initialization and does not probe the object.
    /// </summary>
    public override bool Installed
    {
      get
      {
        // If checkDb fails during init, the instance is already assigned, so Installed stays true
        // even though the database check failed.
        return !(m_hmailApp==null);
      }
    }

    protected void reconnect()
    {
      // Cleared first, so that a failure inside doInit before the instance is created leaves the
      // provider marked as not installed.
      m_hmailApp = null;
      try
      {
        doInit();
      }
      catch(Exception ex)
      {
        MailLogger.IgnoreError(ex);
      }
    }

    protected override void doSettingsChanged()
    {
      reconnect();
    }

    public override string Version
    {
      get
      {
        // Goes through mailApp, so reading the version can trigger re-initialization.
        return (string) mailApp.GetType().InvokeMember("Version",BindingFlags.GetProperty,null,mailApp,null);
      }
    }

    public override string DisplayName
    {
      get
      {
        // For example, an IdString of "X" and a Version of "5.1" give "X v.5.1". Every read makes
        // a COM round trip.
        return String.Format("{0} v.{1}",IdString,Version);
      }
    }

    public override int Priotity
    {
      get
      {
        return HIGH_PRIORITY;
      }
    }

    #endregion

    #region methods
    /// <summary>
    /// return item count
    /// </summary>
    protected int getCount(object Object)
    {
      // The cast throws InvalidCastException unless the COM property returns a boxed int.
      return (int)Object.GetType().InvokeMember("Count",BindingFlags.GetProperty,null,Object,null);
    }

    protected object getItem(object Object,int Index)
    {
      // Callers pass indexes from 0 to Count-1.
      return Object.GetType().InvokeMember("Item",BindingFlags.GetProperty,null,Object,new object[]{Index});
    }

    protected void doInit()
    {
      // The cached connection is dropped, so the next getDbConnection call reopens it and decrypts
      // the password through the new instance. Errors during disposal are ignored.
      if(m_connection != null)
      {
        try
        {
          m_connection.Dispose();
        }
        catch(Exception ex)
        {
          MailLogger.IgnoreError(ex);
        }
      }
      m_connection = null;

      // GetTypeFromProgID returns null for an unregistered ProgID, which leads init to its null
      // branch.
      init(Type.GetTypeFromProgID(getClassName()));
    }

    private void init(Type type)
    {
      if(type!=null)
      {
        m_hmailApp = Activator.CreateInstance(type);
        // This hook runs after the object is created and before the database check.
        doAfterSuccessInit();
        checkDb();
      }
      else
      {
        m_hmailApp = null;
      }
    }

    protected virtual void doAfterSuccessInit() { }
    
    protected void checkDb()
    {
      try
      {
        // Any failure is logged as a warning and rethrown as MailSrvProviderConnectException
        // carrying the display name.
        doCheckDb();
      }
      catch(Exception ex)
      {
        string message = String.Format("Cannot get hmail database for '{0}'. Is hMailServer database running?",DisplayName);
        MailLogger.Warning(message,ex.Message);
        throw new MailSrvProviderConnectException(message,ex);
      }
    }

    protected virtual void doCheckDb()
    {
      object oDB=  mailApp.GetType().InvokeMember("Database",BindingFlags.GetProperty,null,mailApp,null);
      int version = (int)oDB.GetType().InvokeMember("CurrentVersion",BindingFlags.GetProperty,null,oDB,null);

      // A CurrentVersion of 0 is treated as an unusable database.
      if(version==0)
      {
        throw new InvalidOperationException("Unknown db version");
      }
    }

    /// <summary>
    /// Reloads a COM collection before it is read. A failure is ignored, and lookups then proceed
    /// on the collection's current contents.
    /// </summary>
    private void refreshObject(object Object)
    {
      try
      {
        Object.GetType().InvokeMember("Refresh",BindingFlags.InvokeMethod,null,Object,null);
      }
      catch(Exception ex)
      {
        MailLogger.IgnoreError(ex);
      }
    }

    protected object getMailAccount(CMailAccount MailAccount)
    {
      // Throws MailSrvProviderConnectException when the database is unreachable, rather than
      // returning null.
      checkDb();
      object oDomains = mailApp.GetType().InvokeMember("Domains",BindingFlags.GetProperty,null,mailApp,null);
      refreshObject(oDomains);

      int domainsCnt = getCount(oDomains);
      for(int domainIdx = 0;domainIdx < domainsCnt;domainIdx++)
      {
        object oDomain = getItem(oDomains,domainIdx);
        object oAccounts = oDomain.GetType().InvokeMember("Accounts",BindingFlags.GetProperty,null,oDomain,null);
        refreshObject(oAccounts);
        try
        {
          // The fast path asks each domain for the address directly. A null result or an exception
          // falls through to the linear scan below.
          object oAcc = oAccounts.GetType().InvokeMember("ItemByAddress",BindingFlags.GetProperty,null,oAccounts,new object[]{MailAccount.UserNameWithDomain});
          if(oAcc!=null) return oAcc;
        }
        catch(Exception ex)
        {
          // Logs only when the message differs from the previous one, which suppresses identical
          // errors repeated across domains and across calls.
          if((null == lastErrorMessageFromItemByAddress)
            ||(lastErrorMessageFromItemByAddress != ex.Message))
          {
            MailLogger.IgnoreError(ex);
          }
          lastErrorMessageFromItemByAddress = ex.Message;
        }
        MailLogger.Debug("ItemByAddress returns null. Try manuall search.");

      	// somethings wrong, try exasmple
        try
        {
          int accountCnt = getCount(oAccounts);
      	  for(int accountIdx=0;accountIdx<accountCnt;accountIdx++)
      	  {
      		  object oAcc = oAccounts.GetType().InvokeMember("Item",BindingFlags.GetProperty,null,oAccounts,new object[]{accountIdx});
      		  if(oAcc!=null)
      		  {
      			  string Address = oAcc.GetType().InvokeMember("Address",BindingFlags.GetProperty,null,oAcc,null) as string;
			        if(Address!=null && Address.Trim().ToLower()==MailAccount.UserNameWithDomain.ToLower())
			        {
    	              return oAcc;
    			    }	
  		      }
          }
  	    }
        catch(Exception ex)
        {
          MailLogger.IgnoreError(ex);
        }
      }
      // Reached when no domain has a matching account.
      return null;
    }

    protected string getDataPath(CMailAccount MailAccount)
    {
      // For example, a data path of C:\Srv\Data, domain example.com and user john give
      // C:\Srv\Data\example.com\john.
      return Path.Combine(Path.Combine(getDataPath(),MailAccount.DomainName),MailAccount.UserNameWithoutDomain);
    }

    protected string getDataPath()
    {
      // A failed lookup is not cached, so each call retries it until one succeeds.
      if(m_datapath!=null) return m_datapath;
      try
      {
        string datapath = doGetDataPath();

		    if(!Directory.Exists(datapath))
		    {
          throw new DirectoryNotFoundException(datapath);
        }

        m_datapath = datapath;
      }
      catch(Exception ex)
      {
        // Both a resolution failure and a missing directory surface as
        // MailSrvProviderServerException.
        throw new MailSrvProviderServerException("Can not determine hmail data path!",ex);
      }
      return m_datapath;
    }

    /// <summary>
    /// Follows ProgID to CLSID to LocalServer32, or to InprocServer32 as a fallback, and reads each
    /// key's default value. From the server binary's path it goes up two directories and appends
    /// Data.
    /// </summary>
    protected virtual string doGetDataPath()
    {
      string clsid = null;
      string binPath =null;
      using(RegistryKey psKey = Registry.ClassesRoot.OpenSubKey(getClassName()))
      {
        if(psKey!=null)
        {
          MailLogger.Debug("Open key:"+psKey.Name);
          using(RegistryKey subKey = psKey.OpenSubKey("CLSID"))
          {
		        if(subKey!=null)
		        {
              MailLogger.Debug("Open key:"+subKey.Name);
              clsid = subKey.GetValue(null) as string;
            }
          }
        }
      }
      if(clsid!=null)
      {
        using(RegistryKey clsRoot = Registry.ClassesRoot.OpenSubKey("CLSID\\"+clsid))
        {
          if(clsRoot!=null)
          {
            MailLogger.Debug("Open key:"+clsRoot.Name);
            using(RegistryKey localServer32 = clsRoot.OpenSubKey("LocalServer32"))
            {
              if(localServer32!=null) 
              {
                MailLogger.Debug("Open key:"+localServer32.Name);
                binPath = localServer32.GetValue(null) as string;
              }
            }

            // InprocServer32 is consulted only when LocalServer32 is missing or its default value
            // is not a string.
            if(binPath==null)
            {
              using(RegistryKey inprocServer32 = clsRoot.OpenSubKey("InprocServer32"))
              {
                if(inprocServer32!=null) 
                {
                  MailLogger.Debug("Open key:"+inprocServer32.Name);
                  binPath = inprocServer32.GetValue(null) as string;
                }			
              }
            }
          }
        }
      }
      if(binPath==null)
      {// fail!
        // Any missing registry key ends here, and getDataPath wraps the exception.
        throw new ArgumentNullException("getDataPath");
      }
      MailLogger.Debug("Bin path:"+binPath);
      // For example, "C:\Srv\Bin\srv.exe" in quotes loses its quotes, the two GetDirectoryName
      // calls give C:\Srv\Bin and then C:\Srv, and Combine gives C:\Srv\Data.
      binPath = binPath.Replace("\"",string.Empty);
      binPath = System.IO.Path.GetDirectoryName(binPath);
      binPath = System.IO.Path.GetDirectoryName(binPath);
      binPath = System.IO.Path.Combine(binPath,"Data");
      return binPath;
    }

    IDbConnection getDbConnection()
    {
      // The connection is opened once and reused. On any failure the error is logged, m_connection
      // stays null and null is returned, so the next call tries again.
      if(m_connection==null)
      {
        try
        {
          string dataPath = this.getDataPath();
          // The INI file sits in Bin beside the data directory. For example, C:\Srv\Data gives
          // C:\Srv\Bin\hMailServer.INI.
          string iniPath = Path.Combine(Path.GetDirectoryName(dataPath),@"Bin\hMailServer.INI");

          // A missing key yields an empty string.
          string typeOfDB = IniFile.GetStringFromIniFile("Database","type",string.Empty,iniPath);
          string username = IniFile.GetStringFromIniFile("Database","username",string.Empty,iniPath);
          string password = IniFile.GetStringFromIniFile("Database","password",string.Empty,iniPath);
          string passwordencryption = IniFile.GetStringFromIniFile("Database","passwordencryption",string.Empty,iniPath);
          string host = IniFile.GetStringFromIniFile("Database","server",string.Empty,iniPath);
          string port = IniFile.GetStringFromIniFile("Database","port",string.Empty,iniPath);
          string database = IniFile.GetStringFromIniFile("Database","database",string.Empty,iniPath);

          // An encrypted password is decrypted through the COM Utilities object, so this step
          // needs a live mailApp.
          if(passwordencryption == "1")
          {
            object Utilities = mailApp.GetType().InvokeMember("Utilities",BindingFlags.GetProperty,null,mailApp,null);
            ParameterModifier mod = new ParameterModifier(2);
            mod[0] = false;
            mod[1] = true;

            object[] oParameters = new object[2];
            oParameters[0] = password;
            oParameters[1] = "";
	
            password = (string)Utilities.GetType().InvokeMember("BlowfishDecrypt",BindingFlags.InvokeMethod,null,Utilities,new object[]{password});
          }

          // The type is compared case-insensitively. Any type other than mssql or mysql leaves
          // m_connection null, and null is returned without logging.
          if(String.Compare(typeOfDB,"mssql",true) == 0)
          {
            SqlConnection conn = new SqlConnection();
            SqlConnectionStringBuilder connBuilder = new SqlConnectionStringBuilder();
            connBuilder.DataSource = host ?? string.Empty;
            connBuilder.InitialCatalog = database ?? string.Empty;
            connBuilder.UserID = username ?? string.Empty;
            connBuilder.Password = password ?? string.Empty;
            connBuilder.IntegratedSecurity = false;
            conn.ConnectionString = connBuilder.ConnectionString;
            // The password is masked in the logged connection description.
            MailLogger.Debug("Connect to hmail mssql database",String.Format("SERVER={0};database={1};UID={2};PWD={3};Trusted_Connection=False",host,database,username,"******"));
            conn.Open();
            m_connection = conn;
          }
          else if(String.Compare(typeOfDB,"mysql",true) == 0)
          {
            MySqlConnection conn = new MySqlConnection();
            // uint.Parse throws on an empty or non-numeric port. The catch below handles that, and
            // null is returned.
            conn.ConnectionParameters = new MySqlConnectionParameters()
            {
              host = host,
              port = uint.Parse(port),
              database = database,
              user = username,
              password = password
            };
            MailLogger.Debug("Connect to hmail mysql database",String.Format("SERVER={0};PORT={1};UID={2};PASSWORD={3};Database={4}",host,port,username,"******",database));
            conn.Open();
            m_connection = conn;
          }
        }
        catch(Exception ex)
        {
          MailLogger.HandleException(ex,false,true);
          m_connection = null;
        }
      }
      return m_connection;
    }

    /// <summary>
    /// Fills imapFolders with folder id mapped to full path, using a backslash as separator, and
    /// imapFlags with message id mapped to ImapStruct. Errors are logged rather than thrown, so the
    /// caller may receive partial or empty tables.
    /// </summary>
    void loadMessageFlags(object Account,Hashtable imapFolders, Hashtable imapFlags)
    {
      try
      {
        int accountId = Convert.ToInt32(Account.GetType().InvokeMember("ID",BindingFlags.GetProperty,null,Account,null));

        IDbConnection conn = getDbConnection();
        if(conn!=null)
        {
          IDbCommand cmd = conn.CreateCommand();
          try
          {
            // accountId is an int, so only digits are appended to the query.
            cmd.CommandText = "select * from hm_imapfolders where folderaccountid="+accountId.ToString();
            Hashtable hashParentFolder = new Hashtable();
            Hashtable hashFolderName = new Hashtable();
            using(IDataReader reader = cmd.ExecuteReader())
            {
              int idxFolderId = reader.GetOrdinal("folderid");
              int idxFolderName = reader.GetOrdinal("foldername");
              int idxFolderParentId = reader.GetOrdinal("folderparentid");
              while(reader.Read())
              {
                int idFolder = reader.GetInt32(idxFolderId);
                string name = reader.GetString(idxFolderName);

                if(name==null) name = string.Empty;
                // Hashtable.Add throws on a duplicate folder id. The inner catch then ends folder
                // loading, and message flags are still read.
                imapFolders.Add(idFolder,name);
                hashParentFolder.Add(idFolder,reader.GetInt32(idxFolderParentId));
                hashFolderName.Add(idFolder,name);
              }
              // Prefixes each folder with the names of its ancestors. For example, with 1 INBOX
              // (parent 0), 2 Work (parent 1) and 3 Old (parent 2), folder 3 becomes Work\Old,
              // then INBOX\Work\Old, and stops because 0 was not loaded. The names come from the
              // unmodified hashFolderName, so the order of iteration does not matter.
              foreach(int imapFolderId in hashParentFolder.Keys)
              {
                int imapParentFolderId = (int)hashParentFolder[imapFolderId];
                // The walk also stops when a folder names itself as its own parent.
                while(imapParentFolderId!=imapFolderId && imapFolders.ContainsKey(imapParentFolderId))
                {
                  // An empty name gets the parent name alone, without a leading separator.
                  if(imapFolders[imapFolderId].ToString()==string.Empty)
                  {
                    imapFolders[imapFolderId] = hashFolderName[imapParentFolderId].ToString();
                  }else
                  {
                    imapFolders[imapFolderId] = hashFolderName[imapParentFolderId].ToString()+'\\'+imapFolders[imapFolderId].ToString();
                  }
                  if(!hashParentFolder.ContainsKey(imapParentFolderId))
                  {
                    break;
                  }
                  imapParentFolderId = (int)hashParentFolder[imapParentFolderId];
                }
              }
            }
          }
          catch(Exception ex)
          {
            MailLogger.HandleException(ex,false,true);
          }

          // This runs even if the folder query failed, and it reuses the same command object.
          cmd.CommandText = "select * from hm_messages where messageaccountid="+accountId.ToString();
          {
            IDataReader reader = cmd.ExecuteReader();
            try
            {
              int idxMessageId = reader.GetOrdinal("messageid");
              // Optional columns are located by case-insensitive name. A missing column leaves -1,
              // which skips that flag or keeps the folder id at -1.
              int idxFolderId = -1;
              int idxSeen = -1;
              int idxAnswered = -1;
              int idxFlagged = -1;
              int idxDraft = -1;
              for(int i=0;i<reader.FieldCount;i++)
              {
                string name = reader.GetName(i);
                if(String.Compare(name,"messagefolderid",true)==0)
                {
                  idxFolderId = i;
                }else if(String.Compare(name,"messageflagseen",true)==0)
                {
                  idxSeen = i;
                }else if(String.Compare(name,"messageflaganswered",true)==0)
                {
                  idxAnswered = i;
                }else if(String.Compare(name,"messageflagflagged",true)==0)
                {
                  idxFlagged = i;
                }else if(String.Compare(name,"messageflagdraft",true)==0)
                {
                  idxDraft = i;
                }
              }
              while(reader.Read())
              {
                CIMAP4MailMessageFlags flags = CIMAP4MailMessageFlags.None;
                int imapFolderId = -1;
                if(idxFolderId>=0)
                {
                  imapFolderId = reader.GetInt32(idxFolderId);
                }
                // Flag columns are read as Int16, and any value above zero sets the flag.
                if(idxSeen>=0 && reader.GetInt16(idxSeen)>0)
                {
                  flags |= CIMAP4MailMessageFlags.Seen;
                }
                if(idxFlagged>=0 && reader.GetInt16(idxFlagged)>0)
                {
                  flags |= CIMAP4MailMessageFlags.Flagged;
                }
                if(idxAnswered>=0 && reader.GetInt16(idxAnswered)>0)
                {
                  flags |= CIMAP4MailMessageFlags.Answered;
                }
                if(idxDraft>=0 && reader.GetInt16(idxDraft)>0)
                {
                  flags |= CIMAP4MailMessageFlags.Draft;
                }
                
                // A duplicate message id throws here, and the outer catch stops loading the
                // remaining messages.
                imapFlags.Add(reader.GetInt32(idxMessageId),new ImapStruct(imapFolderId,flags));
              }
            }
            finally
            {
              if(reader!=null) reader.Dispose();
            }
          } 
        }       
      }
      catch(Exception ex)
      {
        MailLogger.HandleException(ex,false,true);
      }
    }

    /// <summary>
    /// Looks up the account, loads the folder and flag tables, then dumps every COM message with
    /// its body file. Flags and a folder path are added when the message id is found in the tables.
    /// Failures on single messages are logged and counted, and one exception after the loop reports
    /// them.
    /// </summary>
    protected override void DoBackupMessages(CMailAccount MailAccount,MailBackupWriter Dumper)
    {
      object oAcc = getMailAccount(MailAccount);
      if(oAcc!=null)
      {
        // Load imap structures
        Hashtable imapFolders = new Hashtable();
        Hashtable imapFlags = new Hashtable();
        loadMessageFlags(oAcc,imapFolders,imapFlags);
        
        object oMessages = oAcc.GetType().InvokeMember("Messages",BindingFlags.GetProperty,null,oAcc,null);
        int messageCount = getCount(oMessages);
        LogMessageCount(messageCount,MailAccount);

        int currentIndex = 0;
        int countErrors = 0;
        for(int i=0;i<messageCount;i++)
        {
          // A 1-based position, used only in the failure log.
          currentIndex++;
          // This runs outside the try, so an exception it raises is not counted as a message error
          // and leaves the loop.
          MailSrvProvider.CheckBreak();
          try
          {
            object oMessage = getItem(oMessages,i);
            string FileName = (string)oMessage.GetType().InvokeMember("Filename",BindingFlags.GetProperty,null,oMessage,null);
     	      int MessageId = (int)oMessage.GetType().InvokeMember("ID",BindingFlags.GetProperty,null,oMessage,null);

            MailMessage msg = new MailMessage(MessageId.ToString());
            msg.BodyPath = Dumper.SaveMailMessageBodyFromFile(MailAccount,FileName);

            // Messages missing from the table, for instance after flag loading failed, are dumped
            // without flags or a folder name.
            if(imapFlags.ContainsKey(MessageId))
            {
              ImapStruct imap = imapFlags[MessageId] as ImapStruct;
              if(imap!=null)
              {
                msg.MailMessageFlags = imap.ImapFlags;
                if(imapFolders.ContainsKey(imap.ImapFolderId))
                {
                  msg.SetFolderName(imapFolders[imap.ImapFolderId].ToString());
                }
              }
            }
            Dumper.DumpMessage(msg);
          }
          catch(Exception ex)
          {
            LogReadMessageFailed(currentIndex,MailAccount);
            MailLogger.Warning("hMailsrvprovideR::DoBackupMessages",ex.Message);
            // пропустить письмо, если бэкап, и в случае клонирования
            countErrors ++;
          }
        }

        if(countErrors>0)
        {
          throw new MailSrvProviderException(Translator.Format("ERR_ACOUNT_HAS_ERROR",MailAccount));
        }
      }
      else
      {
        // Raised when neither the direct lookup nor the scan finds the account.
        throw new MailSrvProviderAccounException(string.Format("account {0} not found",MailAccount.DisplayName));
      }
    }

    protected override bool DoCheckAccount(CMailAccount MailAccount)
    {
      // Exceptions from checkDb inside getMailAccount propagate instead of returning false.
      return getMailAccount(MailAccount) != null;
    }

    public override void CloseObjects()
    {
      if(m_wasRestore)
      {
        m_wasRestore = false;
        try
        {
          // The flag is cleared before the restart, so a failed restart is logged and not retried.
          this.restartService();
        }
        catch(Exception ex)
        {
          MailLogger.HandleException(ex,false,true);
        }
      }
      if(m_connection!=null)
      {
        try
        {
          // If Dispose throws, m_connection stays assigned.
          m_connection.Dispose();
          m_connection = null;
        }
        catch(Exception ex)
        {
          MailLogger.HandleException(ex,false,true);
        }
      }
    }
    #endregion

    /// <summary>
    /// Pairs a message's folder id, -1 when no folder column exists, with the flags built from the
    /// message's flag columns.
    /// </summary>
    private class ImapStruct
    {
      public int ImapFolderId;
      public CIMAP4MailMessageFlags ImapFlags;

      public ImapStruct(int FolderId,CIMAP4MailMessageFlags Flags)
      {
        ImapFolderId = FolderId;
        ImapFlags = Flags;
      }
    }
  }
}
