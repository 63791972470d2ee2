/*
 * Gives static access to translated strings for the module "WinAgent", through a translator that
 * is built once from MigratorConfig.LocaleDirectory.
 */
namespace WinAgent
{
	using ForeignMigratorCore;

	internal class WALocalization
	{
		public static string GetString(string key)
		{
			return m_translator.GetString(key);
		}

		public static string GetString(string key, params object[] objects)
		{
			return m_translator.Format(key, objects);
		}

		private const string m_moduleName = "WinAgent";

		/// <summary>
		/// Runs once before the first GetString call, so the translator is never null in either
		/// overload.
		/// </summary>
		static WALocalization()
		{
			string localeDirectory = MigratorConfig.LocaleDirectory;
			m_translator = new NewTranslator(localeDirectory, m_moduleName);
		}

		/// <summary>
		/// The single translator shared by both overloads: plain lookups use GetString, and
		/// formatted ones use Format with the given arguments.
		/// </summary>
		static NewTranslator m_translator;
	}
}
