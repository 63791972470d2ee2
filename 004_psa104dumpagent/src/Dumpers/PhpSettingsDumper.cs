/*
 * Builds a PhpSettings object for one settings id. It reads the optional notice text joined
 * through Notes, then every name/value row from PhpSettingsParameters. It returns null in conflict
 * mode or when neither text nor parameters exist.
 */
using System;
using System.Collections.Generic;

using psa9dumpagent;
using psa9dumpagent.Dumpers;
using psadumpschema;
using psadumpagent;

namespace psa104dumpagent.Dumpers
{
	public class PhpSettingsDumper : Dumper
	{
		public const string PHP_SETTING_ID = "phpSettingsId";

		public PhpSettingsDumper(Psa9DumpAgent dumpAgent)
			: base(dumpAgent)
		{
		}

		/// <summary>
		/// Convert.ToUInt64 turns a null string into 0. It throws for text that is not numeric or
		/// is outside the ulong range.
		/// </summary>
		public PhpSettings DumpSettings(string settinsId)
		{
			return DumpSettings(Convert.ToUInt64(settinsId));
		}

		public PhpSettings DumpSettings(UInt64 settinsId)
		{
			// Conflict-only dumps skip PHP settings entirely and run no query.
			if (DumpEnv.Params.ForConflicts)
			{
				return null;
			}
			PhpSettings retSettings = new PhpSettings();

			string query = string.Format("SELECT `text` FROM Notes INNER JOIN PhpSettings ON Notes.id = PhpSettings.noteId WHERE PhpSettings.id = {0}", settinsId);
			using (PSASQLRecordSet rs = DumpEnv.db.query(query))
			{
				// Only the first note row is used; without one, noticeText stays unset.
				if (rs.next())
				{
					retSettings.noticeText = rs["text"];
				}
			}

			retSettings.settings = new System.Collections.Generic.List<PhpSetting>();
			query = string.Format("SELECT `name`, `value` FROM PhpSettingsParameters WHERE id = {0}", settinsId);
			using (PSASQLRecordSet rs = DumpEnv.db.query(query))
			{
				while (rs.next())
				{
					retSettings.settings.Add(new PhpSetting(rs["name"], rs["value"]));
				}
			}

			// Empty results become null rather than an empty object. For example, an id with no
			// note and no parameter rows makes callers assign null.
			if (string.IsNullOrEmpty(retSettings.noticeText) && retSettings.settings.Count <= 0)
			{
				return null;
			}

			return retSettings;
		}
	}
}
