using System;
using System.Collections;
using System.Configuration;
using System.Xml;

namespace ForeignMigratorEngineCore.Configuration
{
	/// <summary>
	/// The platforms' settings from the program's .config file: a section "Platforms" (registered
	/// with this class as its handler) holding one &lt;Platform id="{guid}"&gt; element per
	/// platform, whose content is that platform's own XML config, e.g. the mail migrator's
	/// &lt;Providers&gt; and &lt;Accounts&gt;.
	/// </summary>
	public class PlatformsConfig : IConfigurationSectionHandler
	{
		public const string SectionName = "Platforms";

		private readonly Hashtable m_platforms = new Hashtable(StringComparer.OrdinalIgnoreCase);

		public object Create(object parent, object configContext, XmlNode section)
		{
			PlatformsConfig config = new PlatformsConfig();
			foreach (XmlNode node in section.ChildNodes)
			{
				XmlElement platform = node as XmlElement;
				if (platform != null && platform.Name == "Platform" && platform.HasAttribute("id"))
					config.m_platforms[platform.GetAttribute("id")] = platform.OuterXml;
			}
			return config;
		}

		/// <summary>
		/// The config of the platform with this id, as an XML element; null where the program's
		/// .config file has no such platform (or no Platforms section).
		/// </summary>
		public static string GetConfig(string platformId)
		{
			PlatformsConfig config = ConfigurationManager.GetSection(SectionName) as PlatformsConfig;
			return config == null ? null : (string)config.m_platforms[platformId];
		}
	}
}
