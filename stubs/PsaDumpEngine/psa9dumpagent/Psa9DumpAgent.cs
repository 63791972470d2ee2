// Stand-in for the panel's dump engine (psa9dumpagent): the agent of version 9 and the order of a
// dump: the server, then the selected resellers, clients and domains, each account with its
// selected clients and domains. The version agents override the objects it creates.
using System;
using System.Collections.Generic;
using psadumpagent;
using psadumpschema;

namespace psa9dumpagent
{
    public class Psa9DumpAgent : PsaDumpagent
    {
        private Dumpers.DumpersFactory m_dumpersFactory;
        private VHostContentBuilder m_contentBuilder;
        private List<string> m_selectedDomains;

        public Psa9DumpAgent(DumpEnv dumpEnv, FileNameStructureCreator fsCreator)
            : base(dumpEnv, fsCreator)
        {
        }

        public override string getDumpVersion()
        {
            return "9.0";
        }

        public Dumpers.DumpersFactory DumpersFactory
        {
            get
            {
                if (m_dumpersFactory == null)
                {
                    m_dumpersFactory = getDumpersFactory();
                }
                return m_dumpersFactory;
            }
        }

        public VHostContentBuilder ContentBuilder
        {
            get
            {
                if (m_contentBuilder == null)
                {
                    m_contentBuilder = new VHostContentBuilder(this);
                }
                return m_contentBuilder;
            }
        }

        protected virtual Dumpers.DumpersFactory getDumpersFactory()
        {
            return new Dumpers.DumpersFactory(this);
        }

        protected virtual ServerDumpObject getServerDumpObject(Admin admin, Server server)
        {
            return new ServerDumpObject(this, admin, server);
        }

        protected internal virtual PSADomainObject getPSADomainObject(object owner, Domain domain)
        {
            return new PSADomainObject(this, owner, domain);
        }

        protected internal virtual PSAClientObject getPSAClientObject(object owner, Client client, List<string> domains)
        {
            return new PSAClientObject(this, owner, client, domains.ToArray());
        }

        protected internal virtual PSAResellerObject getPSAResellerObject(object owner, Reseller reseller, List<string> clients, List<string> domains)
        {
            return new PSAResellerObject(this, owner, reseller, clients.ToArray(), domains.ToArray());
        }

        /// <summary>
        /// The selected domains of an account, in the order the panel lists them.
        /// </summary>
        internal List<string> selectedDomainsOf(string login)
        {
            return new List<string>(DumpEnv.PsaStructure.GetDomains(login)).FindAll(m_selectedDomains.Contains);
        }

        public override MigrationDump dump()
        {
            DumpParams dumpParams = DumpEnv.Params;
            PsaStructure structure = DumpEnv.PsaStructure;
            MigrationDump result = new MigrationDump();
            result.dumpVersion = getDumpVersion();
            result.admin = new Admin();

            List<string> resellers = new List<string>(dumpParams.Resellers ?? new List<string>());
            DumpEnv.FilterReselers(resellers);
            List<string> clients = new List<string>(dumpParams.Clients ?? new List<string>());
            DumpEnv.FilterClients(clients);
            m_selectedDomains = new List<string>(dumpParams.Domains);
            DumpEnv.FilterDomains(m_selectedDomains);
            List<string> dumpedClients = new List<string>();
            List<string> dumpedDomains = new List<string>();

            if (dumpParams.m_dumpServerInfo)
            {
                result.server = new Server();
                dumpObject("server", getServerDumpObject(result.admin, result.server));
            }
            foreach (string reseller in resellers)
            {
                List<string> resellerClients = new List<string>(structure.GetClients(reseller)).FindAll(clients.Contains);
                List<string> resellerDomains = selectedDomainsOf(reseller);
                dumpObject("reseller " + reseller, getPSAResellerObject(result.admin, new Reseller(reseller), resellerClients, resellerDomains));
                dumpedClients.AddRange(resellerClients);
                dumpedDomains.AddRange(resellerDomains);
                foreach (string client in resellerClients)
                {
                    dumpedDomains.AddRange(selectedDomainsOf(client));
                }
            }
            foreach (string client in clients.FindAll(c => !dumpedClients.Contains(c)))
            {
                List<string> clientDomains = selectedDomainsOf(client);
                dumpObject("client " + client, getPSAClientObject(result.admin, new Client(client), clientDomains));
                dumpedDomains.AddRange(clientDomains);
            }
            foreach (string domain in m_selectedDomains.FindAll(d => !dumpedDomains.Contains(d)))
            {
                dumpObject("domain " + domain, getPSADomainObject(result.admin, new Domain(domain)));
            }
            return result;
        }

        /// <summary>
        /// A failed object is reported, and the dump goes on with the next.
        /// </summary>
        internal void dumpObject(string description, PSADumpObject dumpObject)
        {
            try
            {
                DumpEnv.addDebug("Dump " + description);
                dumpObject.dump();
            }
            catch (Exception e)
            {
                DumpEnv.onError("Unable to dump " + description, e);
            }
        }
    }
}
