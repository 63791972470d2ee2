/*
 * Loads every row of the accounts table into a dictionary once, at construction, and answers
 * password lookups by account id from that cache. An empty id or an id that is not in the cache
 * yields an empty pre_crypted password and an error entry, not an exception.
 */
namespace psa110dumpagent.Dumpers 
{
	using System;
	using System.Collections.Generic;

	using psadumpagent;
	using psadumpschema;
	using psadumpschema.Types;
	using psa9dumpagent;

	public class PasswordDumper : psa9dumpagent.Dumpers.PasswordDumper
	{
		/// <summary>
		/// Maps each account id to its password and type. It is filled once and never refreshed, so
		/// accounts added later are reported as not found.
		/// </summary>
		Dictionary<string, KeyValuePair<string, PasswordType> > m_passwordsCache;

		public PasswordDumper(Psa9DumpAgent dumpAgent)
				: base(dumpAgent)
		{
			loadPasswordsCache();
		}

		private void loadPasswordsCache()
		{
			m_passwordsCache = new Dictionary<string, KeyValuePair<string, PasswordType> >();
			using (PSASQLRecordSet rs = Db.query("select `id`, `password`, `type` from accounts")) {
				while (rs.next()) {
					string accountId = null;
					try {
						accountId = rs["id"];
						string password = rs["password"];
						// Add throws on a duplicate id. The catch logs the error and keeps the
						// first entry, as it also does when the type column does not parse.
						m_passwordsCache.Add(accountId, 
							new KeyValuePair<string, PasswordType>(password, 
									rs.getEnum<PasswordType>("type")));
					} catch (Exception e) {
						DumpEnv.onError(string.Format("Unable to get psa.account data for id {0}", accountId), e);
					}
				}
			}
		}

		public override Password CreateAccountPassword(string accountId)
		{
			Password safePasswordEntity = new Password(string.Empty);
			// This default is kept for the empty-id and not-found cases.
			PasswordType passwordType = PasswordType.pre_crypted;

			if (string.IsNullOrEmpty(accountId)) {
				DumpEnv.addError("Empty account id!. Return empty password");
			} else if (m_passwordsCache.ContainsKey(accountId)) {
				KeyValuePair<string, PasswordType> passwordInfo = m_passwordsCache[accountId];
				passwordType = passwordInfo.Value;
				safePasswordEntity.Value = m_passwordsCache[accountId].Key;
			} else {
				DumpEnv.addError(string.Format("Could not find password for account "
					+ "id '{0}'. Return empty password", accountId));
			}

			safePasswordEntity.type = new PasswordTypeEntity(passwordType);

			return safePasswordEntity;
		}
	}
}
