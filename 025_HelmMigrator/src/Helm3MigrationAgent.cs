/*
 * A command-line agent that either answers one query about a Helm3 hosting database or, when no
 * query flag matches, builds a migration dump. Main picks a query from the first argument and a
 * minimum argument count. Each query looks up domains, servers, services or IP addresses through
 * the Helm3 classes, writes its answer to standard output and returns an exit code. Any other
 * arguments fall through to the dump path, which describes the dump, initializes the agent,
 * optionally limits it to reseller or client lists, then prepares the dump from the quick-info
 * XML.
 */
using System;
using System.Xml;
using System.Collections.Generic;

using Helm3;
using ForeignMigratorCore;

namespace HelmMigrator
{
    public class Helm3MigrationAgent
    {
        /// <summary>
        /// Prints the disk usage of the first domain named args[1], using args[2] parsed as an
        /// integer id, or prints 0 when no domain matches; both cases return 0. A non-numeric
        /// args[2] makes int.Parse throw.
        /// </summary>
        static int GetDiskspaceUsage(string[] args)
        {
            string domain = args[1];
            string diskspace_id = args[2];

            foreach (CDomain d in CDomain.SearchByName(domain))
            {
                decimal used_mb = CDiskSpace.SearchByDomain(d.Id, int.Parse(diskspace_id));
                Console.WriteLine(used_mb);
                return 0;
            }

            Console.WriteLine("0");

            return 0;
        }

        /// <summary>
        /// Gathers each server's primary address plus its extra addresses, and prints the root web
        /// directory of the first WWW service on the first server whose list holds args[1]. If no
        /// server or service matches, nothing is printed but 0 is still returned.
        /// </summary>
        static int GetVhostDir(string[] args)
        {
            string ip = args[1];

            foreach (CServer server in CServer.Search())
            {
                List<string> ips = new List<string>();

                ips.Add(server.IPAddress);
                foreach (CIPAddress addr in CIPAddress.SearchByServer(server.Id))
                    ips.Add(addr.Address);

                if (ips.Contains(ip))
                {
                    foreach (CService service in CService.SearchByServer(server.Id, ServiceType.WWW))
                    {
                        Console.WriteLine(service.RootWebDirectory);
                        return 0;
                    }
                }
            }

            return 0;
        }

        /// <summary>
        /// Prints the interface name of the first mail service found on a domain named args[1].
        /// Unlike the lookups above, it returns 1 when no such service exists.
        /// </summary>
        static int GetMailProvider(string[] args)
        {
            string name = args[1];

            foreach (CDomain domain in CDomain.SearchByName(name))
            {
                foreach (CService service in CService.SearchByDomain(domain.Id, ServiceType.Mail))
                {
                    Console.WriteLine(service.InterfaceName);
                    return 0;
                }
            }

            return 1;
        }

        /// <summary>
        /// Both branches return 0, so only the printed text shows whether a domain named args[1]
        /// exists: "True" means none was found.
        /// </summary>
        static int IsFakeDomain(string[] args)
        {
            string name = args[1];

            if (CDomain.SearchByName(name).Count > 0)
            {
                Console.WriteLine("False");
                return 0;
            }
            else
            {
                Console.WriteLine("True");
                return 0;
            }
        }

        static int GetServiceIps(string[] args)
        {
            string domain_name = args[1];
            string service = args[2];

            foreach (CDomain domain in CDomain.SearchByName(domain_name))
            {
                // args[2] is parsed as a number and cast straight to ServiceType, so "3" becomes
                // (ServiceType)3.
                foreach (CService service_info in CService.SearchByDomain(domain.Id, (ServiceType)int.Parse(service)))
                {
                    // Only the first matching service is written: one ip-addresses root whose
                    // first ip-address is the service's server IP, followed by one per extra
                    // address of that server.
                    XmlDocument doc = new XmlDocument();
                    XmlNode root = doc.CreateElement("ip-addresses");
                    doc.AppendChild(root);
                    XmlElement primary = doc.CreateElement("ip-address");
                    primary.SetAttribute("ip", service_info.ServerIpAddress);
                    root.AppendChild(primary);

                    foreach (CIPAddress addr in CIPAddress.SearchByServer(service_info.ServerId))
                    {
                        XmlElement other = doc.CreateElement("ip-address");
                        other.SetAttribute("ip", addr.Address);
                        root.AppendChild(other);
                    }

                    doc.Save(Console.Out);
                    return 0;
                }
            }

            return 1;
        }

        static int GetServerIps(string[] args)
        {
            string name = args[1];
            // Produces the same XML shape as GetServiceIps for a server found by NetBIOS name, and
            // returns 0.
            CServer server = CServer.GetByServerNetBiosName(name);

            XmlDocument doc = new XmlDocument();

            XmlNode root = doc.CreateElement("ip-addresses");
            doc.AppendChild(root);

            XmlElement primary = doc.CreateElement("ip-address");
            primary.SetAttribute("ip", server.IPAddress);
            root.AppendChild(primary);

            foreach (CIPAddress addr in CIPAddress.SearchByServer(server.Id))
            {
                XmlElement other = doc.CreateElement("ip-address");
                other.SetAttribute("ip", addr.Address);
                root.AppendChild(other);
            }

            doc.Save(Console.Out);
            return 0;
        }

        static int Main( string[] args )
        {
            // Each flag also needs its own minimum count. A flag given with too few arguments,
            // such as "--get-diskspace-usage" with one value, falls to the dump branch.
            if ( args.Length >= 3 && args[0] == "--get-diskspace-usage" )
            {
               return GetDiskspaceUsage(args);
            }
            else if ( args.Length >= 2 && args[0] == "--get-vhost-dir" )
            {
                return GetVhostDir(args);
            }
            else if ( args.Length >= 2 && args[0] == "--get-mail-provider" )
            {
                return GetMailProvider(args);
            }
            else if ( args.Length >= 2 && args[0] == "--is-fake-domain" )
            {
                return IsFakeDomain(args);
            }
            else if ( args.Length >= 3 && args[0] == "--get-service-ips" )
            {
                return GetServiceIps(args);
            }
            else if ( args.Length >= 2 && args[0] == "--get-server-ips" )
            {
                return GetServerIps(args);
            }
            else
            {
                Helm3Agent agent = new Helm3Agent();

                DumpDescription dump_description = new DumpDescription( agent.PlatformID, new MigrationParameters() );
                dump_description.m_RemoteNativeDumpDirectory = @"c:\migrator";

                // The agent is initialized with the description's parameters before it is given
                // the description itself.
                agent.Initialize(dump_description.m_MigrationParameters);
                agent.InitializeDump( dump_description );

                // Flag/value pairs are read at positions 0–1 and 2–3, so a reseller list and a
                // client list can both be given. If the same flag appears in both positions, the
                // later call runs last.
                if (args.Length >= 2)
                {
                    if (args[0] == "--resellers-list")
                    {
                        agent.InitializeResellersList(args[1]);
                    }
                    else if (args[0] == "--clients-list")
                    {
                        agent.InitializeClientsList(args[1]);
                    }
                }

                if (args.Length >= 4)
                {
                    if (args[2] == "--resellers-list")
                    {
                        agent.InitializeResellersList(args[3]);
                    }
                    else if (args[2] == "--clients-list")
                    {
                        agent.InitializeClientsList(args[3]);
                    }
                }

                // The quick-info XML is taken after any list filters are applied, then passed with
                // the description to PrepareDump.
                string quick_info_xml = agent.GetQuickInfoXml();

                agent.PrepareDump(dump_description, quick_info_xml);
                return 0;
            }
        }
    }
}
