/*
 * Defines the abstract base for mail server providers, together with a static registry shared by
 * all of them. LoadMailProviders scans a directory for assemblies whose names end in
 * "mailsrvprovider.dll" and creates one instance of each concrete subclass. It keeps them in a
 * single list ordered by priority, then applies per-provider parameters from the configuration
 * XML. Each instance holds a table of string parameters; changes made between BeginUpdate and
 * EndUpdate are coalesced into one doSettingsChanged call. The public BackupMessages,
 * RestoreMessages and CheckAccount methods test the capability flags, validate and log, then hand
 * off to overridable Do* methods. The exception hierarchy, the Translator for localized messages
 * and the flag enums sit alongside.
 */
using System;
using System.Collections;
using System.IO;
using System.Xml;
using System.Collections.Specialized;
using System.Reflection;
using ForeignMigratorCore;
using System.Text;

namespace MailMsgMigrMng
{
	public abstract class MailSrvProvider
	{

		#region MailProviderKey_Definition

		public const string PROVIDER_PORT = "Port";
		public const string PROVIDER_LOGIN = "SysLogin";
		public const string PROVIDER_PASSWORD = "SysPassword";
		public const string PROVIDER_SERVICENAME = "Service";

		/// <summary>
		/// Parameter keys used by CreateIMAPProvider; P_ServerPort and PROVIDER_PORT hold the same
		/// text, so both address the same entry in the parameter table.
		/// </summary>
		public const string P_ServerName = "Address";
		public const string P_ServerPort = "Port";
		public const string P_Timeout = "Timeout";
		/// <summary>
		/// isSecretParameter masks any key containing "password" in any case, so values under this
		/// key and under PROVIDER_PASSWORD are logged as "***".
		/// </summary>
		public const string P_LoginPassword = "LoginPassword";
		public const string P_LoginName = "LoginName";

		#endregion

		/// <summary>
		/// Element name and attribute that ReadMailSrvProviderParameters looks for in the
		/// configuration XML, e.g. &lt;Provider idString="IMAP4" Port="143"/&gt;.
		/// </summary>
		public const string Node_MailSrvProvider = "Provider";
		public const string NodeAttr_Provider = "idString";

		#region Known_Mail_Provider_Id_Definitions

		/// <summary>
		/// Ids compared case-insensitively against each provider's IdString by GetProvider(string,
		/// bool); "imap4" matches MAIL_PROVIDER_IMAP4.
		/// </summary>
		public const string MAIL_PROVIDER_POP3 = "POP3";
		public const string MAIL_PROVIDER_IMAP4 = "IMAP4";
		public const string MAIL_PROVIDER_MAILENABLE = "MailEnable";
		public const string MAIL_PROVIDER_SMTP = "SMTP";
		public const string MAIL_PROVIDER_SMARTER_MAIL = "SmarterMail";
		public const string MAIL_PROVIDER_SMARTER_MAIL4 = "SmarterMail4";
		public const string MAIL_PROVIDER_MERAK = "MerakMailServer";
		public const string MAIL_PROVIDER_IMAIL = "IMail";
		public const string MAIL_PROVIDER_HMAIL3 = "hMail3";
		public const string MAIL_PROVIDER_HMAIL4 = "hMail4";
		public const string MAIL_PROVIDER_MDAEMON = "MDaemon";
		public const string MAIL_PROVIDER_MSEXCHANGE = "Microsoft Exchange 2003";
		public const string MAIL_PROVIDER_COMMUNIGATEPRO = "Communigate Pro";

		#endregion

		/// <summary>
		/// Capability bits fixed at construction; CanBackupMessages, CanRestoreMessages and
		/// CanCheckAccount each test one bit of this value.
		/// </summary>
		private MailSrvProviderFlags m_flags;
		/// <summary>
		/// Suggested values for Priotity; loadProvider keeps the registry ordered from the highest
		/// Priotity to the lowest.
		/// </summary>
		public const int LOW_PRIORITY = 1;
		public const int NORMAL_PRIORITY = 15;
		public const int HIGH_PRIORITY = 30;
		public const int VERYHIGH_PRIORITY = 50;

		/// <summary>
		/// Parameter name to string value, filled through SetParameterValue and LoadParameters;
		/// index-based access walks the Hashtable's key enumeration order.
		/// </summary>
		private Hashtable m_parameters;

		/// <summary>
		/// Registry shared by every subclass; it stays null until the first provider is created,
		/// and a reload resets it to null.
		/// </summary>
		private static ArrayList m_providers;

		/// <summary>
		/// Nesting depth of BeginUpdate/EndUpdate; while it is above zero, changed() only records
		/// m_wasChanged and doSettingsChanged waits for the outermost EndUpdate.
		/// </summary>
		private int m_lockCount;
		private bool m_wasChanged;

		public abstract string IdString { get; }
		public abstract bool Installed { get; }
		public abstract string Version { get; }
		public abstract string DisplayName { get; }
		/// <summary>
		/// Ordering key for the registry: a larger value places the provider earlier, so its match
		/// wins in GetProvider(string) when two providers share an IdString.
		/// </summary>
		public abstract int Priotity {
			get;
		}

		public abstract void CloseObjects();

		static MailSrvProvider()
		{
		}

		#region Constructor

		/// <summary>
		/// loadProvider and CreateIMAPProvider use Activator.CreateInstance(Type), so each concrete
		/// subclass needs a public parameterless constructor that calls this one with its flags.
		/// </summary>
		public MailSrvProvider(MailSrvProviderFlags MailSrvProviderFlags)
		{
			m_flags = MailSrvProviderFlags;
			m_parameters = new Hashtable();
		}

		#endregion

		#region Properties

		/// <summary>
		/// GetProvider with available set to true returns null for a provider that is not
		/// Available; by default that means not Installed.
		/// </summary>
		public virtual bool Available {
			get {
				return Installed;
			}
		}

		/// <summary>
		/// Meant to be called during long operations: it logs the localized ERR_USER_BREAK text and
		/// throws MailSrvProviderUserBreakException, which CanCotinueWork treats as a reason to
		/// stop.
		/// </summary>
		public static void CheckBreak ()
		{
			if (MailMsgMigrMng.MailMigratorMng.WantBreakProcess()) {
				MailLogger.Admin (Translator.GetString (Translator.ERR_USER_BREAK));
				throw new MailSrvProviderUserBreakException(Translator.GetString (Translator.ERR_USER_BREAK));
			}
		}

		/// <summary>
		/// Returns 0 before any provider has loaded, so loops bounded by this count do nothing on
		/// an empty registry.
		/// </summary>
		public static int ProvidersCount {
			get {
				if (m_providers == null) {
					return 0;
				} else {
					return m_providers.Count;
				}
			}
		}

		/// <summary>
		/// Before any load it throws IndexOutOfRangeException; an index outside a loaded list
		/// raises ArrayList's ArgumentOutOfRangeException instead.
		/// </summary>
		public static MailSrvProvider GetProvider (int Index, bool available)
		{
			if (m_providers != null) {
				MailSrvProvider Provider = (MailSrvProvider)m_providers [Index];
				if (available && !Provider.Available) {
					Provider = null;
				}
				return Provider;
			} else {
				throw new IndexOutOfRangeException ();
			}
		}

		/// <summary>
		/// Linear scan in priority order that returns the first case-insensitive IdString match; a
		/// null or empty id yields null. An id that matches but is not Available also yields null
		/// when available is true, and the scan does not continue to later providers.
		/// </summary>
		public static MailSrvProvider GetProvider(string idString, bool available)
		{
			if (string.IsNullOrEmpty(idString) ) {
				return null;
			}

			for (int i = 0; i < ProvidersCount; i++) {
				MailSrvProvider result = GetProvider(i, false);
				if (string.Compare(result.IdString, idString, StringComparison.OrdinalIgnoreCase) == 0)
				{
					if (available && !result.Available) {
						result = null;
					}
					return result;
				}
			}
			return null;
		}

		/// <summary>
		/// Exact runtime type comparison, so a subclass of an already loaded provider type still
		/// counts as new.
		/// </summary>
		private static bool isProviderLoaded(Type t)
		{
			if (m_providers != null) {
				foreach (object obj in m_providers){
					if (obj.GetType() == t)
						return true;
				}
			}
			return false;
		}

		/// <summary>
		/// Does nothing for a type already in the registry, so repeated loads without reload add no
		/// duplicates; a failing constructor is logged and that type is skipped.
		/// </summary>
		private static void loadProvider (Type type)
		{
			if (isProviderLoaded(type)) {
				return;
			}

			MailLogger.Debug ("Found MailProvider type", type.FullName);
			try {
				MailSrvProvider msp = (MailSrvProvider)Activator.CreateInstance (type);
				if (m_providers == null) {
					m_providers = new ArrayList ();
				}

				// Finds the first provider with a strictly lower Priotity. With priorities [50,
				// 15, 15], a new 30 goes to index 1, and a new 15 goes to index 3 after the equal
				// ones, so ties keep load order.
				int ii = 0;
				for (; ii < ProvidersCount; ii++) {
					if (msp.Priotity > GetProvider (ii, false).Priotity) {
						break;
					}
				}

				m_providers.Insert (ii, msp);
				MailLogger.Debug (string.Format ("RegisterProvider {0}. Capability: {1}", msp.IdString, msp.MailSrvProviderFlags.ToString ()));
			} catch (Exception ex) {
				MailLogger.HandleException (ex);
			}
		}

		#endregion

		#region Static Methods

		///<summary>
		///      Loads all assemblies of providers from specified directory
		///</summary>
		///<param name="MailProviderDir">
		///      Specifies a directory to load providers from
		///</param>
		///<param name="reload">
		///      Reloads providers if it has already been loaded.
		///</param>
		public static void LoadMailProviders (string MailProviderDir, bool reload)
		{
			// With DoNotLoadProviders set, the registry and parameters are left exactly as they
			// are.
			if (MailMsgMigrMng.MailMigratorConfig.DoNotLoadProviders) {
				return;
			}

			try {
				// A null or empty directory falls back to MailMigratorConfigDirectory.
				if ((MailProviderDir == null) || (MailProviderDir == String.Empty)) {
					MailProviderDir = MailMsgMigrMng.MailMigratorConfig.MailMigratorConfigDirectory;
				}

			// A reload discards every registered instance and its parameters; without reload, new
			// assemblies only add types not yet registered.
			if (reload) {
				m_providers = null;
			}

			// A missing or unreadable directory throws here; the outer catch logs it and
			// LoadDefaultSettings is not reached.
			string[] files = System.IO.Directory.GetFiles(
					MailProviderDir,
					"*mailsrvprovider.dll");

			// Search for providers in assemblies that we know about
			foreach (string assemblyFile in files) {
				// Each assembly has its own catch, so a file that fails to load or whose GetTypes
				// throws is logged and skipped, and the remaining files are still scanned.
				try {
					MailLogger.Debug("Load assembly "+ assemblyFile);
					// Create a new assembly from the plugin file we're adding.
					Assembly asm = ixvarel.AssemblyLoader.LoadAssembly(assemblyFile);

					// Next, we'll loop through all the Types found
					//  in the assembly.
					foreach(Type type in asm.GetTypes()) {
						// We're only interested in the ones that
						//  are subclasses of MailSrvProvider
						if (!type.IsAbstract && type.IsSubclassOf (typeof(MailSrvProvider))) {
							loadProvider(type);
						}
					}
				} catch (Exception ex) {
					MailLogger.Error("MailProvider::LoadMailProviders failed!", ex.Message);
				}
			}

			// Parameters from the configuration are applied only after all providers exist,
			// because ReadMailSrvProviderParameters throws for ids not yet registered.
			LoadDefaultSettings();

			} catch (Exception ex) {
				MailLogger.Error("MailProvider::LoadMailProviders failed!", ex.Message);
			}
		}

		/// <summary>
		/// True only when the reader is positioned on an element named "Provider", not on its end
		/// tag or attributes.
		/// </summary>
		static public bool IsMailSrvProviderNode(XmlReader XmlReader)
		{
			if (XmlReader == null) {
				throw new ArgumentNullException("XmlReader");
			}
			return ((XmlReader.NodeType == XmlNodeType.Element) && (XmlReader.Name == Node_MailSrvProvider));
		}

		/// <summary>
		/// Ids of providers that are no longer shipped; their configuration elements are ignored
		/// instead of being rejected as unknown.
		/// </summary>
		private static bool isDeprecatedMailProvider( string providerId )
		{
			if (string.Compare(providerId, MAIL_PROVIDER_IMAIL, StringComparison.OrdinalIgnoreCase) == 0)
			{
				return true;
			}
			if (string.Compare(providerId, MAIL_PROVIDER_HMAIL3, StringComparison.OrdinalIgnoreCase) == 0) {
				return true;
			}
			if (string.Compare(providerId, MAIL_PROVIDER_HMAIL4, StringComparison.OrdinalIgnoreCase) == 0) {
				return true;
			}
			if (string.Compare(providerId, MAIL_PROVIDER_MDAEMON, StringComparison.OrdinalIgnoreCase) == 0) {
				return true;
			}
			return false;
		}

		/// <summary>
		/// Looks the provider up with available set to false, so a provider that is registered but
		/// not installed still receives its configured parameters.
		/// </summary>
		private static void ReadMailSrvProviderParameters(XmlReader XmlReader)
		{
			if (IsMailSrvProviderNode(XmlReader) == false)
				return;
			string idMailSrvProvider = XmlReader.GetAttribute(NodeAttr_Provider);
			if (string.IsNullOrEmpty(idMailSrvProvider))
			{
				throw new ArgumentException("Provider idString attribute is not given");
			}

			MailSrvProvider Provider = GetProvider(idMailSrvProvider, false);
			if (Provider == null)
			{
				// An unknown id throws unless it is one of the deprecated ids, which return
				// quietly; the caller logs the exception and moves on to the next element.
				if (isDeprecatedMailProvider(idMailSrvProvider))
				{
					return;
				}
				throw new ArgumentException(string.Format("Unknown Provider '{0}'!", idMailSrvProvider));
			}

			Provider.LoadParameters(XmlReader);
			return;
		}

		#region Public Static Methods

		/// <summary>
		/// Builds a new, separate instance of the registered IMAP4 provider type with local
		/// connection settings; it returns null when no IMAP4 provider is loaded.
		/// </summary>
		public static MailSrvProvider CreateIMAPProvider ()
		{
			MailSrvProvider result = null;
			MailSrvProvider IMAPProvider = GetProvider(MAIL_PROVIDER_IMAP4, false);
			if (IMAPProvider != null) {
				result = (MailSrvProvider)Activator.CreateInstance(IMAPProvider.GetType());

				string[] parameterNames = new string[] {
					P_ServerName,
					P_ServerPort,
					P_Timeout
				};

				// The timeout is read from the registered instance's public "TimeOut" property by
				// reflection and divided by 1000, e.g. 60000 becomes "60"; a missing property or a
				// non-integer value throws.
				string[] parameterValues = new string[] {
					"127.0.0.1",
					"143",
					(int.Parse(IMAPProvider.GetType().InvokeMember("TimeOut", BindingFlags.GetProperty, null, IMAPProvider, null).ToString())/1000).ToString()
				};

				// Arrays of equal length, so LoadParameters applies all three values inside one
				// update batch.
				result.LoadParameters(parameterNames, parameterValues);

			}
			return result;
		}

		#endregion

		/// <summary>
		/// XmlTextReader(string) treats its argument as a URL or file path, not as XML text; any
		/// failure, including a missing file, is logged and not rethrown.
		/// </summary>
		public static void LoadDefaultSettings(string XmlCommand)
		{
			try {
				XmlTextReader XmlReader = new XmlTextReader(XmlCommand);
				XmlReader.DtdProcessing = DtdProcessing.Ignore;
				LoadDefaultSettings(XmlReader);
			} catch (Exception e) {
				MailLogger.HandleException(e);
			}
		}

		/// <summary>
		/// Each Provider element is handled under its own try, so one bad element is logged and
		/// reading goes on. Malformed XML throws from Read, which ends the loop at the outer catch.
		/// </summary>
		public static void LoadDefaultSettings(XmlReader XmlReader)
		{
			if (XmlReader == null) {
				return;
			}
			try {
				while (XmlReader.Read()) {
					if (IsMailSrvProviderNode(XmlReader)) {
						try {
							ReadMailSrvProviderParameters(XmlReader);
						} catch (Exception e) {
							MailLogger.HandleException(e);
						}
					}
				}
			}
			catch (Exception e) {
				MailLogger.HandleException(e);
			}
		}

		/// <summary>
		/// Reads provider settings from MailMigratorConfig.ProviderParameters as inline XML text; a
		/// null or empty value leaves parameters unchanged.
		/// </summary>
		public static void LoadDefaultSettings()
		{
			try {
				if ((MailMsgMigrMng.MailMigratorConfig.ProviderParameters != null) && (MailMsgMigrMng.MailMigratorConfig.ProviderParameters != String.Empty)) {
					using (StringReader stringReader = new StringReader(MailMsgMigrMng.MailMigratorConfig.ProviderParameters)) {
						XmlTextReader XmlReader = new XmlTextReader(stringReader);
						XmlReader.DtdProcessing = DtdProcessing.Ignore;
						LoadDefaultSettings(XmlReader);
					}
				}
			} catch (Exception e) {
				MailLogger.HandleException(e);
			}
		}

		public MailSrvProviderFlags MailSrvProviderFlags
		{
			get
			{
				return this.m_flags;
			}
		}
		/// <summary>
		/// Each capability is a single bit test, e.g. flags 3 (BackupMessages | RestoreMessages)
		/// gives true for backup and restore and false for CheckAccount.
		/// </summary>
		public bool CanBackupMessages
		{
			get
			{
				return ((this.m_flags & MailSrvProviderFlags.BackupMessages) != 0);
			}
		}
		public bool CanRestoreMessages
		{
			get
			{
				return ((this.m_flags & MailSrvProviderFlags.RestoreMessages) != 0);
			}
		}
		public bool CanCheckAccount
		{
			get
			{
				return ((this.m_flags & MailSrvProviderFlags.CheckAccount) != 0);
			}
		}

		/// <summary>
		/// Throws MailSrvProviderException naming the capability and the provider's IdString.
		/// </summary>
		protected void CapabilityNotSupported(string Capability)
		{
			throw new MailSrvProviderException(string.Format("Capability {0} does not supported by {1} provider", Capability, IdString));
		}

		#endregion

		/// <summary>
		/// The capability check throws before the try, so that exception propagates without this
		/// method's logging; errors from DoRestoreMessage are logged with a warning and then
		/// rethrown.
		/// </summary>
		public void RestoreMessage(CMailAccount MailAccount, MailMessage MailMessage, MailBackupReader dumpReader) 
		{
			if (!this.CanRestoreMessages) {
				CapabilityNotSupported("Restore Mail Messages");
			}
			try {
				MailLogger.Debug(string.Format("MailProvider::RestoreMessage for account {0} on provider {1}. Message.UID: {2}", 
					MailAccount.DisplayName, DisplayName, MailMessage.UID));
				DoRestoreMessage(MailAccount, MailMessage, dumpReader);
			} catch (Exception ex) {
				MailLogger.HandleException(ex, false, true);
				MailLogger.Warning("MailProvider::RestoreMessage", ex.Message);
				throw;
			}
		}

		/// <summary>
		/// Provider-specific handler of RestoreMessage() method call.
		/// </summary>
		/// <param name="mailAccount">The mail account.</param>
		/// <param name="mailMessage">The mail message.</param>
		/// <param name="mailBackupReader">The mail backup reader.</param>
		protected virtual void DoRestoreMessage(CMailAccount mailAccount, MailMessage mailMessage, MailBackupReader mailBackupReader)
		{
			throw new NotImplementedException();
		}

		/// <summary>
		/// Order of steps: capability check, null checks, start log, provider-specific backup,
		/// finish log. The finish message appears only when DoBackupMessages returns normally, and
		/// any exception is logged and rethrown.
		/// </summary>
		public void BackupMessages(CMailAccount MailAccount, MailBackupWriter Dumper)
		{
			if (!this.CanBackupMessages) {
				CapabilityNotSupported("Backup Mail Messages");
			}

			if (MailAccount == null) {
				throw new ArgumentNullException("MailAccount");
			}
			if (Dumper == null) {
				throw new ArgumentNullException("Dumper");
			}

			try {
				MailLogger.Debug(string.Format("MailProvider::BackupMessages {0} on provider {1}", MailAccount.DisplayName, DisplayName));
				LogAccountDumpStarted(MailAccount);

				DoBackupMessages(MailAccount, Dumper);

				LogAccountDumpFinished(MailAccount);

			} catch (Exception ex) {
				MailLogger.Debug("MailProvider::BackupMessages", ex.ToString());
				MailLogger.Warning(Translator.Format(Translator.ERR_LOADING_MESSAGES, MailAccount.DisplayName, DisplayName), ex.Message);
				throw;
			}
		}

		/// <summary>
		/// Provider-specific handler of BackupMessages() method call.
		/// </summary>
		/// <param name="MailAccount">The account.</param>
		/// <param name="Dumper">The backup writer.</param>
		protected virtual void DoBackupMessages(CMailAccount MailAccount, MailBackupWriter Dumper)
		{
			throw new NotImplementedException();
		}

		/// <summary>
		/// Override this method to get possibility to continue
		/// migration process with another accounts if this error belongs 
		/// to only one mail account
		/// </summary>
		/// <param name="e">exception that has been received</param>
		/// <returns>true - continue with another accounts, false - stop emails restore now</returns>
		public virtual bool CanCotinueWork(Exception e)
		{
			// Connection, timeout and user-break exceptions, including any subclasses of them,
			// return false; every other exception returns true.
			return ! ((e is MailSrvProviderConnectException) || (e is MailSrvProviderTimeOutException) || (e is MailSrvProviderUserBreakException));
		}

		/// <summary>
		/// Capability and null-argument errors propagate. Any exception from DoCheckAccount,
		/// including NotImplementedException from a subclass that does not override it, is logged
		/// and reported as false.
		/// </summary>
		public bool CheckAccount (CMailAccount MailAccount)
		{
			if (!CanCheckAccount) {
				CapabilityNotSupported("Check mail account");
			}

			if (MailAccount == null) {
				throw new ArgumentNullException("MailAccount");
			}

			try {
				MailLogger.Debug(string.Format("MailProvider::CheckAccount {0} on Provider {1}", MailAccount.DisplayName, DisplayName));
				return DoCheckAccount(MailAccount);
			} catch (Exception ex) {
				MailLogger.Debug("MailProvider::CheckAccount", ex.ToString());
				return false;
			}
		}

		/// <summary>
		///  Provider-specific handler of CheckAccount() method call.
		/// </summary>
		/// <param name="MailAccount">The account to be checked for existance on provider</param>
		/// <returns>true if an account exists (can be accessed by mail protocol), false otherwise</returns>
		protected virtual bool DoCheckAccount(CMailAccount MailAccount)
		{
			throw new NotImplementedException();
		}


		/// <summary>
		/// Gets connection parameters that is necessary to work this provider.
		/// </summary>
		/// <returns>null whether provider doesn't need any parameters to connection</returns>
		public virtual Hashtable GetConnectionParameters ()
		{
			return null;
		}

		/// <summary>
		/// implements additional logic 
		/// like writing to file/db list of messages that were restored
		/// </summary>
		/// <param name="mailAccount"></param>
		/// <param name="flags"></param>
		public virtual void RegisterRestoredMessages(CMailAccount mailAccount, StringDictionary flags) { }


		/// <summary>
		/// Builds one debug line such as "GetConnectionParameters at X
		/// :[Port=`143`][LoginPassword=`***`]", with null values shown as &lt;null&gt; and
		/// password-like keys masked.
		/// </summary>
		protected void logConnectionParameters(Hashtable connectionParameters) {
			StringBuilder sb = new StringBuilder();
			sb.Append("GetConnectionParameters at ");
			sb.Append(DisplayName);
			sb.Append(" :");
			foreach (DictionaryEntry de in connectionParameters) {
				sb.Append("[");
				sb.Append(de.Key.ToString());
				sb.Append("=`");
				if (de.Value != null) {
					sb.Append(isSecretParameter(de.Key.ToString()) ? "***" : de.Value.ToString()); 
				}
				else {
					sb.Append("<null>");
				}
				sb.Append("`]");
			}
			MailLogger.Debug("ConnectionParameters", sb.ToString());
		}

		/// <summary>
		/// Substring match ignoring case: "SysPassword" and "LoginPassword" are secret, a null name
		/// is not.
		/// </summary>
		private static bool isSecretParameter(string name)
		{
			return (name != null) && (name.IndexOf("password", StringComparison.OrdinalIgnoreCase) >= 0);
		}

		#region Parameters Methods

		public int ParameterCount
		{
			get
			{
				return m_parameters.Count;
			}
		}

		/// <summary>
		/// Walks the keys, counting Index down, so the cost is linear in the index. An index of 0
		/// or any negative index returns the first key, and an index at or beyond ParameterCount
		/// throws IndexOutOfRangeException.
		/// </summary>
		public string ParameterName(int Index)
		{
			foreach (string key in m_parameters.Keys) {
				if (Index <= 0) {
					return key;
				} else {
					Index--;
				}
			}
			throw new IndexOutOfRangeException();
		}
		/// <summary>
		/// Same indexing rules as ParameterName; the stored value is cast to string.
		/// </summary>
		public string ParameterValue(int Index)
		{
			return (string)m_parameters [ParameterName (Index)];
		}

		/// <summary>
		/// Returns null both for an absent name and for a name stored with a null value.
		/// </summary>
		protected string GetParameterValue(string ParameterName)
		{
			if (m_parameters.ContainsKey(ParameterName)) {
				return (string)m_parameters [ParameterName];
			} else {
				return null;
			}
		}
		/// <summary>
		/// Adds the name if it is new, otherwise replaces the value. A new name with a null value
		/// is added without notification; an unchanged value returns before logging or calling
		/// changed().
		/// </summary>
		protected void SetParameterValue(string ParameterName, string ParameterValue)
		{
			object oldValue = null;
			if (m_parameters.ContainsKey(ParameterName)) {
				oldValue = m_parameters[ParameterName];
				m_parameters[ParameterName] = ParameterValue;
			} else {
				m_parameters.Add (ParameterName, ParameterValue);
			}
			if ((ParameterValue == null) && (oldValue == null)) {
				return;
			}
			// Example: setting "Port" from "143" to "143" stops here; setting it to "110" logs the
			// new value and marks the settings as changed.
			if ((ParameterValue != null) && (ParameterValue.Equals (oldValue))) {
				return;
			}
			MailLogger.Debug (String.Format ("Set Parameter {0} = {1} for {2}", ParameterName, isSecretParameter(ParameterName) ? "***" : ParameterValue, GetType ().Name));
			changed ();
		}

		/// <summary>
		/// Only names already in the table are looked up as attributes, and case-sensitively, so
		/// unknown attributes are ignored and this method never adds parameters. The whole pass
		/// runs inside one update batch.
		/// </summary>
		public void LoadParameters (XmlReader XmlReader)
		{
			BeginUpdate ();
			try {
				for (int i = 0; i < ParameterCount; i++) {
					if (XmlReader.MoveToAttribute (ParameterName (i))) {
						SetParameterValue (ParameterName (i), XmlReader.Value);
					}
				}
			} finally {
				EndUpdate ();
			}
		}

		/// <summary>
		/// Null arrays or arrays of different length are silently ignored. Unlike the XML overload,
		/// this one can add new names, and every assignment is inside one update batch.
		/// </summary>
		public void LoadParameters(string[] ParameterNames, string[] ParameterValues)
		{
			if ((ParameterNames != null) && (ParameterValues != null) && (ParameterNames.Length == ParameterValues.Length)) {
				BeginUpdate();
				try {
					for (int i = 0; i < ParameterNames.Length; i++) {
						SetParameterValue(ParameterNames[i], ParameterValues[i]);
					}
				}
				finally {
					EndUpdate();
				}
			}
		}
		#endregion

		#region Events Methods

		/// <summary>
		/// Calls may nest; each must be paired with EndUpdate, which LoadParameters ensures with
		/// finally.
		/// </summary>
		public void BeginUpdate()
		{
			m_lockCount++;
		}
		/// <summary>
		/// Once the depth falls to zero or below, any recorded change fires doSettingsChanged once.
		/// Example: Begin, Begin, two changes, End (depth 1, nothing happens), End (depth 0, one
		/// notification).
		/// </summary>
		public void EndUpdate()
		{
			m_lockCount--;
			updateSettings();
		}
		/// <summary>
		/// Outside a batch, this notifies at once; inside a batch, only the flag is set until the
		/// outermost EndUpdate.
		/// </summary>
		protected void changed()
		{
			m_wasChanged = true;
			updateSettings();
		}
		private void updateSettings()
		{
			// m_wasChanged is cleared after the callback, so a change raised from inside
			// doSettingsChanged is dropped rather than notified again.
			if ((m_lockCount <= 0) && (m_wasChanged)) {
				doSettingsChanged();
				m_wasChanged = false;
			}
		}
		/// <summary>
		/// Override to react to new parameter values; called at most once per completed batch.
		/// </summary>
		protected virtual void doSettingsChanged()
		{
		}

		#endregion

		/// <summary>
		/// These helpers only format localized log lines with the account and provider display
		/// names; the backup start and finish lines come from BackupMessages.
		/// </summary>
		protected void LogAccountDumpStarted(CMailAccount MailAccount)
		{
			MailLogger.Admin(Translator.Format(Translator.MAIL_ACCOUNT_BACKUP_STARTED, MailAccount.DisplayName, DisplayName));
		}

		protected void LogAccountDumpFinished(CMailAccount MailAccount)
		{
			MailLogger.Admin(Translator.Format(Translator.MAIL_ACCOUNT_BACKUP_FINISHED, MailAccount.DisplayName, DisplayName));
		}

		protected void LogConnectStarted()
		{
			MailLogger.Info(Translator.Format(Translator.CONNECT_TO_SERVER_STARTED, DisplayName));
		}

		protected void LogConnectFinished()
		{
			MailLogger.Info(Translator.Format(Translator.CONNECT_TO_SERVER_FINISHED, DisplayName));
		}

		protected void LogDisconnect()
		{
			MailLogger.Info(Translator.Format(Translator.DISCONNECT_FROM_SERVER, DisplayName));
		}

		protected void LogMessageCount(int MessageCount, CMailAccount MailAccount)
		{
			MailLogger.Info(Translator.Format(Translator.MESSAGES_COUNT, MessageCount, MailAccount.DisplayName, DisplayName));
		}

		protected void LogReadMessageFailed(int MessageNumber, CMailAccount MailAccount)
		{
			MailLogger.Warning(Translator.Format(Translator.ERR_READ_MESSAGE_FAILED, 
				MessageNumber, DisplayName, MailAccount.DisplayName));
		}
	}

	/// <summary>
	/// Root of the provider exceptions; CanCotinueWork sorts errors by the subclasses below, and
	/// the serialization constructor lets instances cross serialization boundaries.
	/// </summary>
	[Serializable]
		public class MailSrvProviderException : Exception
	{
		public MailSrvProviderException(string Message) : base(Message){ }
		public MailSrvProviderException(string message, Exception innerException) : base(message, innerException) { }
		protected MailSrvProviderException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context)
		{
		}
	}

	[Serializable]
		public class MailSrvProviderConnectException : MailSrvProviderException
	{
		public MailSrvProviderConnectException(string Message) : base(Message){ }
		public MailSrvProviderConnectException(string message, Exception innerException) : base(message, innerException) { }
		protected MailSrvProviderConnectException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context)
		{
		}
	}

	[Serializable]
		public class MailSrvProviderTimeOutException : MailSrvProviderException
	{
			public MailSrvProviderTimeOutException(string Message) : base(Message){ }
		public MailSrvProviderTimeOutException(string message, Exception innerException) : base(message, innerException) { }
		protected MailSrvProviderTimeOutException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context)
		{
			}
	}

	[Serializable]
		public class MailSrvProviderAccounException : MailSrvProviderException
	{
			public MailSrvProviderAccounException(string Message) : base(Message){ }
		public MailSrvProviderAccounException(string message, Exception innerException) : base(message, innerException) { }
		protected MailSrvProviderAccounException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context)
		{
			}
	}

	[Serializable]
		public class MailSrvProviderServerException : MailSrvProviderException
	{
			public MailSrvProviderServerException(string Message) : base(Message){ }
		public MailSrvProviderServerException(string message, Exception innerException) : base(message, innerException) { }
		protected MailSrvProviderServerException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context)
		{
			}
	}

	[Serializable]
		public class MailSrvProviderUserBreakException : MailSrvProviderException
	{
		public MailSrvProviderUserBreakException(string Message) : base(Message){ }
		public MailSrvProviderUserBreakException(string message, Exception innerException) : base(message, innerException) { }
		protected MailSrvProviderUserBreakException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context)
		{
		}
	}

	/// <summary>
	/// Maps message keys to localized text through one NewTranslator created for the MailMigrator
	/// module.
	/// </summary>
	public class Translator
	{
		#region MessageMigrationEngine messages
		/// <summary>
		/// Each key's text is its own name; the constants serve only as lookup keys for GetString
		/// and Format.
		/// </summary>
		public const string ERR_MAIL_MIGRATION_HAS_ERRORS = "ERR_MAIL_MIGRATION_HAS_ERRORS";
		public const string ERR_PENDING_OPERATION = "ERR_PENDING_OPERATION";
		public const string MAIL_ACCOUNT_BACKUP_STARTED = "MAIL_ACCOUNT_BACKUP_STARTED";
		public const string MAIL_ACCOUNT_BACKUP_FINISHED = "MAIL_ACCOUNT_BACKUP_FINISHED";
		public const string MAIL_ACCOUNTS_DUMP_STARTED = "MAIL_ACCOUNTS_DUMP_STARTED";
		public const string MAIL_ACCOUNTS_DUMP_FINISHED = "MAIL_ACCOUNTS_DUMP_FINISHED";
		public const string ERR_MAIL_SERVER_CONNECTION_FAILED = "ERR_MAIL_SERVER_CONNECTION_FAILED";
		public const string CONNECT_TO_SERVER_STARTED = "CONNECT_TO_SERVER_STARTED";
		public const string CONNECT_TO_SERVER_FINISHED = "CONNECT_TO_SERVER_FINISHED";
		public const string DISCONNECT_FROM_SERVER = "DISCONNECT_FROM_SERVER";
		public const string ERR_AUTHENTICATION_FAILED = "ERR_AUTHENTICATION_FAILED";
		public const string ERR_READ_MESSAGE_FAILED = "ERR_READ_MESSAGE_FAILED";
		public const string ERR_READ_TIMEOUT = "ERR_READ_TIMEOUT";
		public const string MESSAGES_COUNT = "MESSAGES_COUNT";
		public const string ERR_GET_MESSAGE_COUNT = "ERR_GET_MESSAGE_COUNT";
		public const string ERR_LOAD_MESSAGES = "ERR_LOAD_MESSAGES";
		public const string ERR_LOADING_MESSAGES = "ERR_LOADING_MESSAGES";
		public const string SELECT_IMAP_FOLDER = "SELECT_IMAP_FOLDER";


		public const string ERR_ACOUNT_HAS_ERROR = "ERR_ACOUNT_HAS_ERROR";
		public const string ERR_BACKUP_HAS_ERRORS = "ERR_BACKUP_HAS_ERRORS";
		public const string ERR_TCP_READ_DATA = "ERR_TCP_READ_DATA";
		public const string ERR_TCP_WRITE_DATA = "ERR_TCP_WRITE_DATA";
		#endregion

		#region Restore messages
		public const string RESTORE_FOR_ACCOUNTS_STARTED = "RESTORE_FOR_ACCOUNTS_STARTED";
		public const string RESTORE_ACCOUNT_FROM_RESTORE_STARTED = "RESTORE_ACCOUNT_FROM_RESTORE_STARTED";
		public const string RESTORE_ACCOUNT_STARTED = "RESTORE_ACCOUNT_STARTED";
		public const string RESTORE_ACCOUNT_NOT_FOUND = "RESTORE_ACCOUNT_NOT_FOUND";
		public const string RESTORE_ACCOUNT_FINISHED = "RESTORE_ACCOUNT_FINISHED";
		public const string RESTORE_FINISHED = "RESTORE_FINISHED";

		public const string ERR_RESTORE_ACCOUNTS_HAS_ERRORS = "ERR_RESTORE_ACCOUNTS_HAS_ERRORS";
		public const string ERR_RESTORE_HAS_ERRORS = "ERR_RESTORE_HAS_ERRORS";
		public const string ERR_RESTORE_ACCOUNT_HAS_ERRORS = "ERR_RESTORE_ACCOUNT_HAS_ERRORS";
		#endregion

		#region Default messages
		public const string ERR_NO_PROVIDERS_FOR_BACKUP = "ERR_NO_PROVIDERS_FOR_BACKUP";
		public const string ERR_NO_PROVIDERS_FOR_RESTORE = "ERR_NO_PROVIDERS_FOR_RESTORE";
		public const string WRN_BACKUP_FILE_DOES_NOT_EXIST = "WRN_BACKUP_FILE_DOES_NOT_EXIST";
		public const string ERR_CANNOT_CONTINUE_RESTORE = "ERR_CANNOT_CONTINUE_RESTORE";
		public const string ERR_CANNOT_CONTINUE_RESTORE_ACCOUNT = "ERR_CANNOT_CONTINUE_RESTORE_ACCOUNT";
		public const string ERR_CANNOT_CONTINUE_BACKUP = "ERR_CANNOT_CONTINUE_BACKUP";
		public const string ERR_USER_BREAK = "ERR_USER_BREAK";
		public const string ERR_NO_ACCOUNTS_INFO = "ERR_NO_ACCOUNTS_INFO";
		public const string ERR_NO_RESTORE_ENGINE = "ERR_NO_RESTORE_ENGINE";
		#endregion

		#region Messages of Zalnotor restore process
		public const string PROCESS_MAILACCOUNT_IN_ZALNOTOR = "PROCESS_MAILACCOUNT_IN_ZALNOTOR";
		public const string PROCESS_MAILDOMAIN_IN_ZALNOTOR = "PROCESS_MAILDOMAIN_IN_ZALNOTOR";
		public const string MAIL_ALIAS_RENAMED = "MAIL_ALIAS_RENAMED";
		public const string MAIL_REDIRECT_RENAMED = "MAIL_REDIRECT_RENAMED";
		public const string UNKNOWN_PASSWORD_ACCOUNT = "UNKNOWN_PASSWORD_ACCOUNT";
		public const string CREATE_NEW_DOMAIN = "CREATE_NEW_DOMAIN";
		public const string CREATE_NEW_ACCOUNT = "CREATE_NEW_ACCOUNT";
		public const string PROCESS_MAILACCOUNT_CONTENT = "PROCESS_MAILACCOUNT_CONTENT";
		public const string CREATE_NEW_CLIENT = "CREATE_NEW_CLIENT";
		public const string ROLLBACK_DOMAIN = "ROLLBACK_DOMAIN";
		public const string CREATE_NEW_MAILLIST = "CREATE_NEW_MAILLIST";
		public const string CHANGE_PASSWORD_ACCOUNT = "CHANGE_PASSWORD_ACCOUNT";
		public const string ERR_PASSWORD_UNAVAILABLE = "ERR_PASSWORD_UNAVAILABLE";
		public const string SERVICE_STOPPED = "SERVICE_STOPPED";
		public const string SERVICE_CHANGED = "SERVICE_CHANGED";
		public const string NO_DEFAULT_MAILSERVER_IN_ZALNOTOR = "NO_DEFAULT_MAILSERVER_IN_ZALNOTOR";
		#endregion

		private const string _moduleName = "MailMigrator";
		private static NewTranslator m_translator;

		/// <summary>
		/// Runs on first use of Translator. If the locale directory lookup or NewTranslator throws
		/// here, every later use of the type fails with TypeInitializationException.
		/// </summary>
		static Translator()
		{
			// Directory of results
			string localeDir = MailMigratorConfig.MailMigratorLocaleDirectory;

			// create translator with default exclude options
			m_translator = new NewTranslator(localeDir, _moduleName);
		}
		/// <summary>
		/// Any exception during lookup is swallowed, and the key itself is returned, e.g.
		/// GetString("ERR_USER_BREAK") yields "ERR_USER_BREAK".
		/// </summary>
		public static string GetString(string key)
		{
			string s = key;
			try
			{
				s = m_translator.GetString(key);
			}
			catch
			{
			}
			return s;
		}
		/// <summary>
		/// Unlike GetString, exceptions from the underlying translator propagate to the caller.
		/// </summary>
		public static string Format(string key, params object[] objects)
		{
			return m_translator.Format(key, objects);
		}

	}

	/// <summary>
	/// Only three distinct bits exist (1, 2, 16); every other name is an alias of one of them, so
	/// tests cannot tell aliases apart.
	/// </summary>
	[Flags]
		public enum MailSrvProviderFlags
	{
		// The IMail provider's names (it backs up and checks accounts, it restores nothing), put
		// first: Mono names a value after its last member.
		ArchivedBackupStorage = BackupMessages,
		ExportAlias = BackupMessages,
		AliasMigration = CheckAccount,
		PrimaryOnlyAllData = CheckAccount,
		// The other providers' names. hMail3, hMail4, Merak and MDaemon back up and check
		// accounts; each is named for restore too (the panel's provider must be able to restore,
		// smart restore then puts the messages in over IMAP). hMail deletes nothing.
		RedirectingSMTPMailAndFtpAccounts = BackupMessages,
		RedirectingSMTPForwardersMailAndFtpAccounts = RestoreMessages,
		SqlServerDatabase = CheckAccount,
		ReadOnlyMigrate = BackupMessages,
		WriteMigrate = RestoreMessages,
		RemotingObj = CheckAccount,
		/// <summary>
		/// Zero, so a bit test such as (flags &amp; DeleteMigrate) != 0 is false for every value.
		/// </summary>
		DeleteMigrate = 0,
		Backup = BackupMessages,
		Restore = RestoreMessages,
		DLL = CheckAccount,
		AllowBackup = BackupMessages,
		AllowRestore = RestoreMessages,
		DisableCheckAccount = CheckAccount,
		BackupMessages = 1,
		RestoreMessages = 2,
		CheckAccount = 16,
		/// <summary>
		/// Equals BackupMessages | RestoreMessages, without CheckAccount.
		/// </summary>
		OptimalFlags = 3
	}

	/// <summary>
	/// Bit set of IMAP message flags with provider-specific aliases, combinable with |.
	/// </summary>
	[Flags]
	public enum CIMAP4MailMessageFlags
	{
		// IMail's message flags: read, or not yet read (which no IMAP flag marks).
		MSG_FLAG_SEEN = Seen,
		/// <summary>
		/// Zero, so unread status is found by the absence of Seen, not by testing this bit.
		/// </summary>
		MSG_FLAG_UNREAD = None,
		// MDaemon's names of the IMAP flags.
		MessageNone = None,
		MessageSeen = Seen,
		MessageAnswered = Answered,
		MessagePflagged = Flagged,
		MessageDraft = Draft,
		None = 0,
		Seen = 1,
		Answered = 2,
		Flagged = 4,
		Draft = 8,
		Deleted = 16,
		Forwarded = 32,
		MDNSent = 64,
		// Merak's own mark beside MDNSent (its bit 128); no IMAP flag names it.
		MDNSentManually = 128
	}

	/// <summary>
	/// Callback shapes that receive the MailMigratorMng instance and the account being backed up or
	/// restored.
	/// </summary>
	public delegate void OnBackupMailAccountContentEnd(MailMigratorMng Sender, CMailAccount account);
	public delegate void OnBackupMailAccountContentStart(MailMigratorMng Sender, CMailAccount account);
	public delegate void OnRestoreMailAccountContent(MailMigratorMng Sender, CMailAccount account);
}
