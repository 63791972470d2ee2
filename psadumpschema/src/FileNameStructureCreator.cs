using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace psadumpschema
{
    /// <summary>
    /// Gives each dump object its folder inside the dump, where its content files go: an object's
    /// path is its owner's path and a name of its own. An object not registered lies at the root.
    /// </summary>
    public class FileNameStructureCreator
    {
        private const int c_longLength = 128;
        private const int c_shortLength = 32;

        public class ObjectData
        {
            public string objectId;
            public string path;
        }

        private readonly Dictionary<object, ObjectData> m_objects = new Dictionary<object, ObjectData>();
        private readonly string m_rootPath;

        /// <summary>
        /// A backup profile's name, when given, is the folder all paths lie in.
        /// </summary>
        public FileNameStructureCreator(string profileName, string profileId)
        {
            m_rootPath = string.IsNullOrEmpty(profileName) ? string.Empty : normalizeShortString(profileName, profileId);
        }

        /// <summary>
        /// Registers an account, domain or site under its owner, named after it.
        /// </summary>
        public void RegistryObjectPath(object obj, string name, string id, object owner)
        {
            registryObjectPath(obj, GetObjectPath(owner), null, normalizeLongString(name, id));
        }

        public virtual void RegistryMailNameObjectPath(MailUser mailUser, object owner)
        {
            registryObjectPath(mailUser, GetObjectPath(owner), "mailnames", normalizeLongString(mailUser.name, mailUser.id));
        }

        public virtual void RegistryPhostingObjectPath(Phosting phosting, string phostingId, object owner)
        {
            registryObjectPath(phosting, GetObjectPath(owner), null, "hosting." + phostingId);
        }

        public virtual void RegistrySubdomainObjectPath(Subdomain subDomain, String subdomainId, object owner)
        {
            registryObjectPath(subDomain, GetObjectPath(owner), "subdomains", normalizeShortString(subDomain.ascName, subdomainId));
        }

        public string GetObjectPath(object obj)
        {
            ObjectData data;
            if (obj != null && m_objects.TryGetValue(obj, out data))
            {
                return data.path;
            }
            return m_rootPath;
        }

        /// <summary>
        /// Throws KeyNotFoundException for an object never registered.
        /// </summary>
        protected ObjectData getObjectData(object obj)
        {
            return m_objects[obj];
        }

        /// <summary>
        /// The object's path is parentPath, then folder when given, then objectId.
        /// </summary>
        protected void registryObjectPath(object obj, string parentPath, string folder, string objectId)
        {
            string path = string.IsNullOrEmpty(folder) ? parentPath : Path.Combine(parentPath, folder);
            ObjectData data = new ObjectData();
            data.objectId = objectId;
            data.path = Path.Combine(path, objectId);
            m_objects[obj] = data;
        }

        public static string normalizeLongString(string name, string id)
        {
            return normalize(name, id, c_longLength);
        }

        public static string normalizeShortString(string name, string id)
        {
            return normalize(name, id, c_shortLength);
        }

        /// <summary>
        /// Characters not allowed in a file name become '_'; a name longer than maxLength is cut and
        /// ends in '_' and the id, so two long names stay apart.
        /// </summary>
        private static string normalize(string name, string id, int maxLength)
        {
            StringBuilder result = new StringBuilder(name ?? string.Empty);
            char[] invalid = { '\\', '/', ':', '*', '?', '"', '<', '>', '|' };
            for (int i = 0; i < result.Length; i++)
            {
                if (Array.IndexOf(invalid, result[i]) >= 0 || char.IsControl(result[i]))
                {
                    result[i] = '_';
                }
            }
            if (result.Length == 0 || result.Length > maxLength)
            {
                string suffix = "_" + id;
                result.Length = Math.Max(0, Math.Min(result.Length, maxLength - suffix.Length));
                result.Append(suffix);
            }
            return result.ToString();
        }
    }
}
