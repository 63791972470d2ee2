using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using ForeignMigratorCore;

namespace CyteVo
{
    /// <summary>
    /// The XML the migration manager and the agent exchange besides the quick info itself: the
    /// selection of accounts, and the IP map.
    /// </summary>
    public static class QuickInfo
    {
        /// <summary>
        /// A selection is the quick info cut down to the chosen accounts: the names of its reseller,
        /// client and domain elements. Its admin-info, server and license elements, when there, are
        /// backup parameters (true), and a filter element names a QuickInfoBackupFilter.
        /// </summary>
        public static void parseQuickInfo(string selectedAccounts, out Dictionary<string, object> backupParams,
            out string[] resellers, out string[] clients, out string[] domains)
        {
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(selectedAccounts);
            backupParams = new Dictionary<string, object>();
            foreach (string flag in new string[] { "admin-info", "server", "license" })
            {
                if (doc.SelectSingleNode("//" + flag) != null)
                {
                    backupParams[flag] = true;
                }
            }
            XmlNode filter = doc.SelectSingleNode("//filter");
            if (filter != null)
            {
                backupParams["filter"] = (QuickInfoBackupFilter)Enum.Parse(typeof(QuickInfoBackupFilter), filter.InnerText);
            }
            resellers = names(doc, "//reseller/name");
            clients = names(doc, "//client/name");
            domains = names(doc, "//domain/name");
        }

        private static string[] names(XmlDocument doc, string xpath)
        {
            List<string> result = new List<string>();
            foreach (XmlNode name in doc.SelectNodes(xpath))
            {
                result.Add(name.InnerText);
            }
            return result.ToArray();
        }

        /// <summary>
        /// &lt;ip-map&gt; with each IP as &lt;ip&gt;&lt;shared|exclusive&gt;&lt;source&gt;, shared ones first.
        /// </summary>
        public static string writeIpMap(string[] shared, string[] exclusive)
        {
            // Written by hand, since a StringBuilder-backed writer would declare UTF-16.
            StringBuilder sb = new StringBuilder(@"<?xml version=""1.0"" encoding=""UTF-8""?>");
            XmlWriterSettings settings = new XmlWriterSettings();
            settings.OmitXmlDeclaration = true;
            using (XmlWriter xmlWriter = XmlWriter.Create(sb, settings))
            {
                xmlWriter.WriteStartElement("ip-map");
                writeIps(xmlWriter, "shared", shared);
                writeIps(xmlWriter, "exclusive", exclusive);
                xmlWriter.WriteEndElement();
            }
            return sb.ToString();
        }

        private static void writeIps(XmlWriter xmlWriter, string type, string[] ips)
        {
            foreach (string ip in ips)
            {
                xmlWriter.WriteStartElement("ip");
                xmlWriter.WriteStartElement(type);
                xmlWriter.WriteElementString("source", ip);
                xmlWriter.WriteEndElement();
                xmlWriter.WriteEndElement();
            }
        }
    }
}
