/*
 * Backs up the accounts held in m_accountMng into a dump and restores them from one, picking a
 * MailSrvProvider per account or per message. Backup runs BackupMessages, then doBackupMessages,
 * then doDumpAccount for each account. Restore runs RestoreMessages, then doRestoreMessages, then
 * doRestoreAccountMessages, with an optional first try through a lazily created IMAP provider.
 * Providers that did work are gathered in m_usedProviders and closed once, after the whole run.
 * Failed accounts are counted and logged, and the run goes on unless a user break or a provider
 * refusal stops it.
 */
using System;
using System.Collections;
using System.Collections.Specialized;
using Legacy;
using ForeignMigratorCore;

namespace MailMsgMigrMng
{
	public class MailMigratorMng
	{
		/// <summary>
		/// Opens a named manual-reset event, initially unset and shared by every instance. If that
		/// fails, the error is logged and m_event stays null, so WantBreakProcess reports false.
		/// </summary>
		static MailMigratorMng()
        {
            try
            {
                m_event = Legacy.Kernel.WinAPI.CreateManualResetEvent("mailmigrmngfinishevent", false);
            }
            catch (Exception e)
            {
                MailLogger.HandleException(e, false, true);
            }
        }

        public static void ReloadProviders()
        {
            MailSrvProvider.LoadMailProviders(null, true);
        }

		public void Clear()
		{
			m_accountMng.Clear();
		}

		public void AddMailAccount(string Name, string Password, string DomainName)
		{
			m_accountMng.Add(Name, Password, DomainName);
		}

		/// <summary>
		/// A null document clears the account list instead of loading one.
		/// </summary>
		public void SetMailAccounts(string AccountsXml)
		{
			if (AccountsXml == null)
			{
				m_accountMng.Clear();
				return;
			}
			m_accountMng.LoadFrom(AccountsXml);
		}

		/// <summary>
		/// Returns false, after logging an error, when no provider matches ProviderName.
		/// </summary>
		public static bool SetMailProviderParameters(string ProviderName, string[] ParameterNames, string[] ParameterValues)
		{
			MailSrvProvider provider = MailSrvProvider.GetProvider(ProviderName, false);
			if (provider != null)
			{
				provider.LoadParameters(ParameterNames, ParameterValues);
				return true;
			}
			MailLogger.Error(string.Format("Cannot SetMailProviderParameters. Unknown provider '{0}'.", ProviderName));
			return false;
		}

		/// <summary>
		/// Keeps only accounts whose domain matches one of Domains, ignoring case. For Domains
		/// {"a.com"}, every b.com account is removed and a.com's stay. A null or empty array leaves
		/// all accounts.
		/// </summary>
		public void SelectDomains(string[] Domains)
		{
			if (Domains == null || Domains.Length == 0)
				return;

			foreach (DomainInfo domInfo in m_accountMng.GetDomainList())
			{
				bool doRemove = true;
				foreach (string domainName in Domains)
				{
					if (string.Compare(domainName, domInfo.DomainName, true) == 0)
					{
						doRemove = false;
						break;
					}
				}
				if (doRemove)
				{
					MailLogger.Debug(string.Format("Domain '{0}' does not selected for migraion. Excluded.", domInfo.DomainName));
					for (int i = 0; i < domInfo.Count; i++)
					{
						m_accountMng.Remove(domInfo[i]);
					}
				}
			}
		}

		public void BackupMessages(string dumpFile, string ProviderIdString)
		{
			// Both backup entry points share doBackupMessages and differ only in the content
			// writer: a single dump file here, a folder in BackupMessagesToFolder.
			MailBackupWriter dumper = new MailBackupWriter(new MailBackupFileContentWriter(dumpFile));
			doBackupMessages(dumper, m_accountMng, ProviderIdString);
		}

		public void BackupMessagesToFolder(string dumpFolder, string ProviderIdString)
		{
			MailBackupWriter dumper = new MailBackupWriter(new LegacyMailBackupContentWriter(dumpFolder));
			doBackupMessages(dumper, m_accountMng, ProviderIdString);
		}
		
		protected void doBackupMessages(MailBackupWriter dumper, CAccountMng AccountMng, string ProviderIdString)
		{
			int errorsCount = 0;
			try
			{
				MailLogger.Admin(Translator.Format("MAIL_ACCOUNTS_DUMP_STARTED", AccountMng.Count));
				// EndDump runs in the inner finally and closeUsedProviders in the outer one, so
				// both happen even when the loop throws.
				dumper.BeginDump();
				try
				{
					for (int i = 0; i < AccountMng.Count; i++)
					{
						// The start and end callbacks wrap each account. The end callback still
						// fires after a failed account, but not for the one that stops the loop.
						if (m_OnBackupMailAccountContentStart != null)
							m_OnBackupMailAccountContentStart(this, AccountMng[i]);
						try
						{
							MailSrvProvider.CheckBreak();
                            doDumpAccount(dumper, AccountMng[i], ProviderIdString);
						}
						catch (Exception e)
						{
							errorsCount++;
							MailLogger.Warning(Translator.Format("ERR_ACOUNT_HAS_ERROR", AccountMng[i].UserName), e.Message);

							MailLogger.HandleException(e, false, true);

							// With no provider passed, only a user break stops the dump; other
							// errors move on to the next account.
							if (!canContinueDump(null, e))
							{
								MailLogger.Admin("ERR_CANNOT_CONTINUE_BACKUP", e.Message);
								// Counts every account as failed: with 10 accounts and the
								// stopping error counted third, errorsCount becomes 3 + (10 - 3) =
								// 10.
								errorsCount += (AccountMng.Count - errorsCount);
								break;
							}
						}
						
						if (m_OnBackupMailAccountContentEnd != null)
							m_OnBackupMailAccountContentEnd(this, AccountMng[i]);
					}
				}
				finally
				{
					dumper.EndDump();
				}
			}

			finally
			{
				MailLogger.Admin(Translator.GetString("MAIL_ACCOUNTS_DUMP_FINISHED"));
				closeUsedProviders();
			}

			if (errorsCount > 0)
				MailLogger.Admin(Translator.Format("ERR_MAIL_MIGRATION_HAS_ERRORS", errorsCount, AccountMng.Count));
		}

		/// <summary>
		/// BeginDumpAccount is always matched by EndDumpAccount in the finally, so an account
		/// rejected by the checks below still appears in the dump, with no messages.
		/// </summary>
		protected void doDumpAccount(MailBackupWriter dumper, CMailAccount MailAccount, string ProviderIdString)
		{
			dumper.BeginDumpAccount(MailAccount);
			try
			{
				if (!MailBackup.CanProcessAccount(MailAccount))
				{
					MailLogger.Debug(string.Format("Cannot process mail account {0}.", MailAccount.DisplayName));
					return;
				}
				if (!ixvarel.NameRules.IsCorrectDomainName(MailAccount.DomainName))
				{
					MailLogger.Warning(string.Format("Cannot backup mail account {0}. Domain name is invalid for Zalnotor.", MailAccount.DisplayName));
					return;
				}
				if (!MailMigratorConfig.SkipBackupMailMessages)
				{
					// A named provider is used alone. An unknown name throws, while an unavailable
					// provider, or one that cannot back up, only logs a warning and leaves the
					// account empty.
					if (ProviderIdString != null && ProviderIdString != string.Empty)
					{
						MailSrvProvider provider = getProviderByIdString(ProviderIdString);
						if (provider.Available)
						{
							if (provider.CanBackupMessages)
							{
								provider.BackupMessages(MailAccount, dumper);
								addUsedProviders(provider);
							}
							else
							{
								MailLogger.Warning(string.Format("Provider '{0}' cannot backup mail mesages.", ProviderIdString));
							}
						}
						else
							MailLogger.Warning(string.Format("Provider '{0}' is not available. Cannot backup messages.", ProviderIdString));
					}
					else
					{
						// Without a named provider, the first provider that can check accounts and
						// accepts this one does the backup.
						bool bBackupDone = false;
						for (int j = 0; j < MailSrvProvider.ProvidersCount && !bBackupDone; j++)
						{
							MailSrvProvider curProvider = MailSrvProvider.GetProvider(j, true);
							if (curProvider != null && curProvider.CanBackupMessages && curProvider.CanCheckAccount && curProvider.CheckAccount(MailAccount))
							{
								curProvider.BackupMessages(MailAccount, dumper);
								addUsedProviders(curProvider);
								bBackupDone = true;
							}
						}
						if (!bBackupDone)
                        {
                            // Next, the providers that cannot check accounts are tried in turn. A
                            // failed attempt is logged and the next provider tried, and the first
                            // that finishes counts as done.
                            for (int j = 0; j < MailSrvProvider.ProvidersCount && !bBackupDone; j++)
                            {
                                MailSrvProvider curProvider = MailSrvProvider.GetProvider(j, true);
                                if (curProvider != null && !curProvider.CanCheckAccount && curProvider.CanBackupMessages)
                                {
                                    try
                                    {
                                        curProvider.BackupMessages(MailAccount, dumper);
                                        addUsedProviders(curProvider);
                                        bBackupDone = true;
                                    }
                                    catch (Exception e)
                                    {
                                        MailLogger.Warning(string.Format("Try backup on {0} provider failed", curProvider.DisplayName), e.Message);
                                    }
                                }
                            }
                        }

                        // No provider took the account. The exception reaches doBackupMessages,
                        // which counts it as one failed account.
                        if (!bBackupDone)
							throw new MailSrvProviderAccounException(string.Format("Cannot backup account {0}. Provider not found!", MailAccount.DisplayName));
					}
				}
				else
				{
					MailLogger.Debug("Backup of messages is skipped by configuration value");
				}
			}
			finally
			{
				dumper.EndDumpAccount();
			}
		}

        public void RestoreMessages(string dumpFile, string ProviderIdString)
        {
            MailBackupReader mailBackupReader = new MailBackupReader(dumpFile);
            doRestoreMessages(mailBackupReader, m_accountMng, ProviderIdString);
        }
        
        protected void doRestoreMessages(MailBackupReader mailBackupReader, CAccountMng AccountMng, string ProviderIdString)
        {
            int errorsCount = 0;
            int accountsCount = 0;
            try
            {
                // Starts a fresh used-provider list for this run.
                m_usedProviders = new ArrayList();
                mailBackupReader.BeginRestore();
                try
                {
                    if (AccountMng.Count > 0)
                        MailLogger.Admin(Translator.Format("RESTORE_FOR_ACCOUNTS_STARTED", AccountMng.Count));
                    else
                        MailLogger.Admin(Translator.GetString("RESTORE_ACCOUNT_FROM_RESTORE_STARTED"));

                    ArrayList restoredAccounts = new ArrayList();
                    CMailAccount MailAccount;
                    while ((MailAccount = mailBackupReader.NextAccount()) != null)
                    {
                        // With accounts loaded, only dump accounts equal to one of them are
                        // restored, and the loaded instance replaces the one read from the dump.
                        // With none loaded, every dump account is restored as read.
                        if (AccountMng.Count > 0)
                        {
                            bool FoundInMng = false;
                            for (int i = 0; i < AccountMng.Count; i++)
                            {
                                if (AccountMng[i].Equals(MailAccount))
                                {
                                    MailAccount = AccountMng[i];
                                    FoundInMng = true;
                                    restoredAccounts.Add(MailAccount);
                                    break;
                                }
                            }
                            if (!FoundInMng)
                                MailAccount = null;
                        }
                        if (MailAccount != null && !MailBackup.CanProcessAccount(MailAccount))
                        {
                            MailLogger.Debug(string.Format("Cannot process account {0}", MailAccount.DisplayName));
                            MailAccount = null;
                        }
                        if (MailAccount != null)
                        {
                            MailLogger.Admin(Translator.Format("RESTORE_ACCOUNT_STARTED", MailAccount.DisplayName));
                            accountsCount++;
                            try
                            {
                                doRestoreAccountMessages(mailBackupReader, MailAccount, ProviderIdString);
                            }
                            catch (Exception e)
                            {
                                errorsCount++;
                                MailLogger.HandleException(e, false, true);
                                MailLogger.RegisterError(e);
                                // Only a user break ends the run here; other account failures are
                                // counted and the next account is read.
                                if (!canContinueRestore(null, e))
                                {
                                    MailLogger.Admin("ERR_CANNOT_CONTINUE_RESTORE", e.Message);
                                    break;
                                }
                            }
                            MailLogger.Admin(Translator.Format("RESTORE_ACCOUNT_FINISHED", MailAccount.DisplayName));
                        }
                    }

                    // Reports each loaded account that never appeared in the dump.
                    if (AccountMng.Count > 0 && restoredAccounts.Count != AccountMng.Count)
                    {
                        for (int i = 0; i < AccountMng.Count; i++)
                        {
                            if (!restoredAccounts.Contains(AccountMng[i]))
                            {
                                MailLogger.Admin(Translator.Format("RESTORE_ACCOUNT_NOT_FOUND", AccountMng[i].DisplayName));
                            }
                        }
                    }
                }
                catch (Exception e)
                {
                    // Failures outside a single account, such as in reading the dump, land here
                    // and count as one error.
                    MailLogger.HandleException(e, false, true);
                    MailLogger.Warning("CMailRestoreMng::RestoreAccountsMessages", e.Message);
                    errorsCount++;
                }
                finally
                {
                    mailBackupReader.EndRestore();
                }
            }
            finally
            {
                // With accounts loaded, the total reported is their count, not the number
                // processed: 3 loaded, 2 found in the dump and 1 failing gives 1 error of 3.
                if (AccountMng.Count > 0)
                    accountsCount = AccountMng.Count;
                closeUsedProviders();
            }

            if (errorsCount > 0)
            {
                MailLogger.Admin(Translator.Format("ERR_RESTORE_ACCOUNTS_HAS_ERRORS", errorsCount, accountsCount));
            }
            else
            {
                MailLogger.Admin(Translator.Format("RESTORE_FINISHED", accountsCount));
            }
        }

		/// <summary>
		/// Reads the account's messages with NextMessage until it returns null. With SmartRestore
		/// on, each message is first offered to the IMAP provider; otherwise it goes to
		/// defProvider, chosen up front or found on the first message. Any message error makes the
		/// method throw MigratorException at the end, which the caller counts as a failed account.
		/// </summary>
		protected void doRestoreAccountMessages(MailBackupReader mailBackupReader, CMailAccount MailAccount, string ProviderIdString)
		{
			if (!MailBackup.CanProcessAccount(MailAccount))
			{
				MailLogger.Debug(string.Format("Cannot process account {0}", MailAccount.DisplayName));
				return;
			}
			if (m_OnRestoreMailAccountContent != null)
				m_OnRestoreMailAccountContent(this, MailAccount);
				
			MailSrvProvider defProvider = null;
			// A named provider must be available and able to restore, or the account fails before
			// any message is read.
			if (ProviderIdString != null && ProviderIdString != string.Empty)
			{
				defProvider = getProviderByIdString(ProviderIdString);
				if (!defProvider.Available)
				{
					throw new MailSrvProviderServerException(string.Format("Provider '{0}' is not available. Cannot restore messages.", ProviderIdString));
				}
				if (!defProvider.CanRestoreMessages)
				{
					throw new MailSrvProviderServerException(string.Format("Provider '{0}' cannot restore messages!", ProviderIdString));
				}
			}
			else
			{
				// Otherwise takes the first provider that can check accounts and accepts this one.
				// If none does, defProvider ends null and each message searches below.
				for (int j = 0; j < MailSrvProvider.ProvidersCount; j++)
				{
					defProvider = MailSrvProvider.GetProvider(j, true);
					if (defProvider != null && defProvider.CanCheckAccount && defProvider.CheckAccount(MailAccount))
						break;
					
					defProvider = null;
				}
			}

			MailMessage curMessage;
			StringDictionary restoredMessages = new StringDictionary();
			int messagesCount = 0;
			int errorsCount = 0;
			// Smart restore is off from the start when the chosen provider's IdString is IMAP4.
			bool skipSmartRestore = defProvider != null && defProvider.IdString == "IMAP4";

			try
			{
				while ((curMessage = mailBackupReader.NextMessage()) != null)
				{
					MailSrvProvider.CheckBreak();

                    if (MailMigratorConfig.SmartRestore && !skipSmartRestore)
                    {
                        try
                        {
                            // A message the IMAP provider took is finished: it is neither counted
                            // nor added to restoredMessages. A false return means no installed
                            // IMAP provider, and smart restore is turned off for the rest of this
                            // account.
                            if (restoreUsingImap(MailAccount, curMessage, mailBackupReader))
                                continue;
                            skipSmartRestore = true;
                        }
                        catch (Exception e)
                        {
                            MailLogger.IgnoreError(e);
                            // Connection and account errors turn smart restore off for the
                            // account. Any other error leaves it on, and only this message falls
                            // through to the provider.
                            if (e is MailSrvProviderConnectException || e is MailSrvProviderAccounException)
                            {
                                skipSmartRestore = true;
                            }
                        }
                    }
					messagesCount++;

                    try
                    {
                        MailLogger.Info(string.Format("Restore message {0} for account {1} has started", messagesCount, MailAccount.DisplayName));

                        // Tries the providers that cannot check accounts in order. The first that
                        // restores the message stays in defProvider, so later messages go straight
                        // to it.
                        if (defProvider == null)
                        {
                            bool msgRestored = false;
                            for (int j = 0; j < MailSrvProvider.ProvidersCount && !msgRestored; j++)
                            {
                                defProvider = MailSrvProvider.GetProvider(j, true);
                                if (defProvider != null && !defProvider.CanCheckAccount)
                                {
                                    //Try reatore messages
                                    try
                                    {
                                        defProvider.RestoreMessage(MailAccount, curMessage, mailBackupReader);
                                        msgRestored = true;
                                    }
                                    catch (Exception e)
                                    {
                                        MailLogger.Warning(string.Format("Try restore on {0} provider failed", defProvider.DisplayName), e.Message);
                                        defProvider = null;
                                    }
                                }
                                else
                                {
                                    defProvider = null;
                                }
                            }
                            if (!msgRestored)
                                throw new MailSrvProviderAccounException(string.Format("Cannot restore account {0}. Provider not found!", MailAccount.DisplayName));
                        }
                        else
                            defProvider.RestoreMessage(MailAccount, curMessage, mailBackupReader);

                        // The key is the lower-cased UID, so UIDs that differ only in case share
                        // one entry and the later message's flags win.
                        if (curMessage.HasUID)
                            restoredMessages[curMessage.UID.ToLowerInvariant()] = curMessage.MailMessageFlagsToString();

                        MailLogger.Info(string.Format("Restore message {0} for account {1} has finished", messagesCount, MailAccount.DisplayName));
                    }
                    catch (Exception e)
                    {
                        MailLogger.HandleException(e, false, true);
                        MailLogger.Info(string.Format("Message {0} from account {1} has errors", messagesCount, MailAccount.DisplayName));
                        errorsCount++;
                        // A provider refusal or a user break rethrows to the outer catch, ending
                        // this account's messages.
                        if (!canContinueRestore(defProvider, e))
                            throw;

                        // An account-level error stops this account's remaining messages without
                        // rethrowing.
                        if (e is MailSrvProviderAccounException)
                        {
                            MailLogger.Admin(Translator.Format("ERR_CANNOT_CONTINUE_RESTORE_ACCOUNT", MailAccount.DisplayName), e.Message);
                            break;
                        }
                    }
				}
			}
			catch (Exception e)
			{
				MailLogger.HandleException(e, false, true);
				MailLogger.Info(string.Format("Cannot restore messages (from {0}) for account {1}", messagesCount, MailAccount.DisplayName));
				errorsCount++;
				// Only a user break leaves the method here. Other errors fall through to the final
				// count and MigratorException.
				if (e is MailSrvProviderUserBreakException)
					throw;
			}
			finally
			{
				// Restored messages are registered, and the provider marked for closing, only when
				// smart restore is off or has fallen back to the provider.
				if (!MailMigratorConfig.SmartRestore || skipSmartRestore)
				{
                    if (defProvider != null)
                    {
                        try
                        {
                            defProvider.RegisterRestoredMessages(MailAccount, restoredMessages);
                        }
                        catch (Exception e)
                        {
                            MailLogger.HandleException(e, false, true);
                            errorsCount++;
                        }
                        // Added even when registering fails, so the provider is still closed after
                        // the run.
                        addUsedProviders(defProvider);
                    }
				}
			}

			if (errorsCount > 0)
            {
                MailLogger.Admin(Translator.Format("ERR_RESTORE_ACCOUNT_HAS_ERRORS", MailAccount.DisplayName, errorsCount));
                // The caller catches this and counts the account as one failed account.
                throw new MigratorException(Translator.Format("ERR_RESTORE_ACCOUNT_HAS_ERRORS", MailAccount.DisplayName, errorsCount));
            }
		}

		/// <summary>
		/// The IMAP provider is created on first use and kept for later accounts; if creation
		/// returns null, the next call tries again. Returns false while the provider is missing or
		/// not installed.
		/// </summary>
		private bool restoreUsingImap(CMailAccount MailAccount, MailMessage message, MailBackupReader mailBackupReader)
		{
			if (m_imapProvider == null)
				m_imapProvider = MailSrvProvider.CreateIMAPProvider();
			
			if (m_imapProvider != null && m_imapProvider.Installed)
			{
				m_imapProvider.RestoreMessage(MailAccount, message, mailBackupReader);
				return true;
			}
			return false;
		}

        /// <summary>
        /// Stops when the given provider reports through CanCotinueWork that it cannot go on, or
        /// when the error is a user break. canContinueDump applies the same two tests.
        /// </summary>
        private bool canContinueRestore(MailSrvProvider provider, Exception e)
        {
            if (provider != null && !provider.CanCotinueWork(e))
            {
                return false;
            }
            if (e is MailSrvProviderUserBreakException)
                return false;

            return true;
        }

		/// <summary>
		/// Unlike SetMailProviderParameters, an unknown id throws here, so callers never receive
		/// null.
		/// </summary>
		protected MailSrvProvider getProviderByIdString(string ProvideridString)
		{
			MailSrvProvider provider = MailSrvProvider.GetProvider(ProvideridString, false);
			if (provider == null)
			{
				throw new Exception(string.Format("Unknown provider '{0}'", ProvideridString));
			}
			return provider;
		}

		protected bool canContinueDump(MailSrvProvider provider, Exception e)
		{
			if (provider != null && !provider.CanCotinueWork(e))
			{
				return false;
			}
			if (e is MailSrvProviderUserBreakException)
				return false;

			return true;
		}

        /// <summary>
        /// Optional callbacks, invoked inline with the current account; null means none.
        /// </summary>
        public OnRestoreMailAccountContent m_OnRestoreMailAccountContent = null;
        public OnBackupMailAccountContentStart m_OnBackupMailAccountContentStart = null;
        public OnBackupMailAccountContentEnd m_OnBackupMailAccountContentEnd = null;
		
		/// <summary>
		/// Closes each collected provider. A failing CloseObjects is ignored so the others still
		/// close, and the list is emptied even if enumeration throws.
		/// </summary>
		private void closeUsedProviders()
		{
			try
			{
				foreach (MailSrvProvider provider in m_usedProviders)
				{
					try
					{
						provider.CloseObjects();
					}
					catch (Exception e)
					{
						MailLogger.IgnoreError(e);
					}
				}
			}
			finally
			{
				m_usedProviders.Clear();
			}
		}
		
		/// <summary>
		/// Skips null and providers already listed, so a provider used for many accounts is closed
		/// once.
		/// </summary>
		private void addUsedProviders(MailSrvProvider provider)
		{
			if (provider != null && !m_usedProviders.Contains(provider))
				m_usedProviders.Add(provider);
		}

		private static System.Threading.ManualResetEvent m_event = null;
		
		/// <summary>
		/// Polls without waiting: true once the event has been set, and false when it could not be
		/// created.
		/// </summary>
		public static bool WantBreakProcess()
		{
			return m_event != null ? m_event.WaitOne(0, true) : false;
		}

		private ArrayList m_usedProviders = new ArrayList();
		
		private CAccountMng m_accountMng = new CAccountMng();

		private MailSrvProvider m_imapProvider = null;
	}
}
