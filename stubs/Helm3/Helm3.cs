// Stand-in for Helm 3's own API (the panel's COM objects, namespace Helm3), which can't be had here.
// It answers from a small XML data file whose path is the setting HELM3_DATA (an environment
// variable); the file is read again on every call, so a run or test may rewrite it. Its form:
//   <helm3 version="3.2.1">
//     <server id="1" netbios="WEB01" ip="192.0.2.10">
//       <ip>192.0.2.11</ip>
//       <service id="1" type="WWW" interface="IIS6" root="D:\Domains" />
//       <service id="2" type="Mail" interface="MailEnable" />
//     </server>
//     <user id="1" login="res1" reseller="true" />
//     <user id="2" login="cli1" parent="1" />
//     <package id="1" name="Basic" user="2" />
//     <domain id="1" name="example.com" user="2" package="1" services="1 2">
//       <diskspace id="1" used="12.5" />
//     </domain>
//   </helm3>
// A service's type is WWW, Mail or a number; a user without parent belongs to the administrator; a
// domain's package belongs to the domain's user.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Xml;

namespace Helm3
{
    public enum ServiceType
    {
        WWW = 1,
        Mail = 2
    }

    internal static class Helm3Data
    {
        public const string Setting = "HELM3_DATA";

        public static XmlElement Load()
        {
            string path = Environment.GetEnvironmentVariable(Setting);
            if (string.IsNullOrEmpty(path))
                throw new InvalidOperationException("Helm 3 is not reachable: the setting " + Setting + " names no data file.");
            XmlDocument doc = new XmlDocument();
            doc.Load(path);
            return doc.DocumentElement;
        }

        public static List<T> Select<T>(string xpath, Func<XmlElement, T> make)
        {
            List<T> list = new List<T>();
            foreach (XmlElement e in Load().SelectNodes(xpath))
                list.Add(make(e));
            return list;
        }

        public static int Int(XmlElement e, string name)
        {
            string value = e.GetAttribute(name);
            return value.Length == 0 ? 0 : int.Parse(value, CultureInfo.InvariantCulture);
        }
    }

    public class CSecurity
    {
        public string Version
        {
            get { return Helm3Data.Load().GetAttribute("version"); }
        }
    }

    public class CServer
    {
        public int Id;
        public string IPAddress;

        internal CServer(XmlElement e)
        {
            Id = Helm3Data.Int(e, "id");
            IPAddress = e.GetAttribute("ip");
        }

        public static List<CServer> Search()
        {
            return Helm3Data.Select("server", e => new CServer(e));
        }

        public static CServer GetByServerNetBiosName(string name)
        {
            foreach (XmlElement e in Helm3Data.Load().SelectNodes("server"))
                if (e.GetAttribute("netbios").Equals(name, StringComparison.OrdinalIgnoreCase))
                    return new CServer(e);
            throw new ArgumentException("No server with the NetBIOS name " + name);
        }
    }

    public class CIPAddress
    {
        public string Address;

        public static List<CIPAddress> SearchByServer(int serverId)
        {
            return Helm3Data.Select($"server[@id='{serverId}']/ip", e => new CIPAddress { Address = e.InnerText.Trim() });
        }
    }

    public class CService
    {
        public int ServerId;
        public string ServerIpAddress;
        public string InterfaceName;
        public string RootWebDirectory;

        internal CService(XmlElement e)
        {
            XmlElement server = (XmlElement)e.ParentNode;
            ServerId = Helm3Data.Int(server, "id");
            ServerIpAddress = server.GetAttribute("ip");
            InterfaceName = e.GetAttribute("interface");
            RootWebDirectory = e.GetAttribute("root");
        }

        static bool IsOf(XmlElement e, ServiceType type)
        {
            return (ServiceType)Enum.Parse(typeof(ServiceType), e.GetAttribute("type"), true) == type;
        }

        public static List<CService> SearchByServer(int serverId, ServiceType type)
        {
            List<CService> list = new List<CService>();
            foreach (XmlElement e in Helm3Data.Load().SelectNodes($"server[@id='{serverId}']/service"))
                if (IsOf(e, type))
                    list.Add(new CService(e));
            return list;
        }

        public static List<CService> SearchByDomain(int domainId, ServiceType type)
        {
            XmlElement data = Helm3Data.Load();
            List<CService> list = new List<CService>();
            foreach (XmlElement domain in data.SelectNodes($"domain[@id='{domainId}']"))
                foreach (string id in domain.GetAttribute("services").Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries))
                    foreach (XmlElement e in data.SelectNodes($"server/service[@id='{id}']"))
                        if (IsOf(e, type))
                            list.Add(new CService(e));
            return list;
        }
    }

    public class CUser
    {
        public int Id;
        public int ParentId;
        public string LoginName;
        public bool IsReseller;

        public static List<CUser> Search()
        {
            return Helm3Data.Select("user", e => new CUser
            {
                Id = Helm3Data.Int(e, "id"),
                ParentId = Helm3Data.Int(e, "parent"),
                LoginName = e.GetAttribute("login"),
                IsReseller = e.GetAttribute("reseller") == "true"
            });
        }
    }

    public class CDomain
    {
        public int Id;
        public string Name;

        internal CDomain(XmlElement e)
        {
            Id = Helm3Data.Int(e, "id");
            Name = e.GetAttribute("name");
        }

        public static List<CDomain> SearchByName(string name)
        {
            List<CDomain> list = new List<CDomain>();
            foreach (CDomain d in Helm3Data.Select("domain", e => new CDomain(e)))
                if (d.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
                    list.Add(d);
            return list;
        }

        public static List<CDomain> SearchByUser(int userId)
        {
            return Helm3Data.Select($"domain[@user='{userId}']", e => new CDomain(e));
        }

        public static List<CDomain> SearchByPackage(int packageId)
        {
            return Helm3Data.Select($"domain[@package='{packageId}']", e => new CDomain(e));
        }
    }

    public class CPackage
    {
        public int Id;
        public string Name;

        public static List<CPackage> SearchByUser(int userId)
        {
            return Helm3Data.Select($"package[@user='{userId}']", e => new CPackage
            {
                Id = Helm3Data.Int(e, "id"),
                Name = e.GetAttribute("name")
            });
        }
    }

    public class CDiskSpace
    {
        /// <summary>Space used by the domain under the given disk-space entry, in MB; 0 where none is recorded.</summary>
        public static decimal SearchByDomain(int domainId, int diskSpaceId)
        {
            decimal used = 0;
            foreach (XmlElement e in Helm3Data.Load().SelectNodes($"domain[@id='{domainId}']/diskspace[@id='{diskSpaceId}']"))
                used += decimal.Parse(e.GetAttribute("used"), CultureInfo.InvariantCulture);
            return used;
        }
    }
}
