using System.IO;
using System.Resources;

namespace ForeignMigratorCore
{
    /// <summary>
    /// A module's texts, from its .resources files (module.resources, module.culture.resources) in
    /// the locale folder. A key with no text there stands for itself.
    /// </summary>
    public class NewTranslator
    {
        private readonly ResourceManager m_resources;

        public NewTranslator(string localeDirectory, string module)
        {
            if (localeDirectory != null && Directory.Exists(localeDirectory))
                m_resources = ResourceManager.CreateFileBasedResourceManager(module, localeDirectory, null);
        }

        public string GetString(string key)
        {
            string text = null;
            if (m_resources != null)
            {
                try
                {
                    text = m_resources.GetString(key);
                }
                catch (MissingManifestResourceException)
                {
                }
            }
            return text ?? key;
        }

        public string Format(string key, params object[] args)
        {
            return string.Format(GetString(key), args);
        }
    }
}
