/*
 * Collects what the capability check reads, in insertion order and without merging. Each Add
 * method builds one entry and appends it to its own list. Components keep an add-on flag, and
 * resources and misc settings are plain name-value pairs. Each database server keeps its type,
 * host, port, version and whether it runs on this machine.
 */
using System.Collections.Generic;

namespace CyteVo
{
    /// <summary>
    /// What the server or one domain uses, as the capability check of the migration reads it:
    /// components (with whether an add-on domain uses them), resources, misc settings and
    /// database servers. A name may come more than once.
    /// </summary>
    public class CapabilityInfo
    {
        public class Component
        {
            public string Name;
            public string Value;
            public bool AddOn;
        }

        public class DatabaseServer
        {
            public string Type;
            public string Host;
            /// <summary>
            /// The port is kept as text, exactly as passed in.
            /// </summary>
            public string Port;
            public bool Localhost;
            public string Version;
        }

        /// <summary>
        /// The lists are created once and never replaced; only their contents grow, so a repeated
        /// name simply adds a second entry.
        /// </summary>
        private readonly List<Component> m_components = new List<Component>();
        private readonly List<KeyValuePair<string, string>> m_resources = new List<KeyValuePair<string, string>>();
        private readonly List<KeyValuePair<string, string>> m_misc = new List<KeyValuePair<string, string>>();
        private readonly List<DatabaseServer> m_databaseServers = new List<DatabaseServer>();

        public void AddComponent(string name, string value)
        {
            // The two-argument form records the component as not used by an add-on domain.
            AddComponent(name, value, false);
        }

        public void AddComponent(string name, string value, bool addOn)
        {
            Component component = new Component();
            component.Name = name;
            component.Value = value;
            component.AddOn = addOn;
            m_components.Add(component);
        }

        public void AddResource(string name, string value)
        {
            m_resources.Add(new KeyValuePair<string, string>(name, value));
        }

        public void AddMisc(string name, string value)
        {
            m_misc.Add(new KeyValuePair<string, string>(name, value));
        }

        public void AddDatabaseServer(string type, string host, string port, bool localhost, string version)
        {
            DatabaseServer server = new DatabaseServer();
            server.Type = type;
            server.Host = host;
            server.Port = port;
            server.Localhost = localhost;
            server.Version = version;
            m_databaseServers.Add(server);
        }
    }
}
