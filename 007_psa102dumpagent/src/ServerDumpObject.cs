/*
 * Server-level dump for 10.2 that finds a domain's default SSL certificates through the IP
 * addresses of its website service, following DomainServices, IpAddressesCollections and
 * IP_Addresses to certificates.
 */
using System;
using System.Collections.Generic;
using psadumpschema;
using psadumpagent;
using psa101dumpagent;
using psa9dumpagent;

namespace psa102dumpagent
{
    public class ServerDumpObject : psa101dumpagent.ServerDumpObject
    {
        public ServerDumpObject(Psa9DumpAgent dumpAgent, Admin owner, Server server)
            : base(dumpAgent, owner, server)
        {
        }

        protected override List<string> getDomainDefaultCertsIds(string id)
        {
            List<string> certIds = new List<string>();
            string query =
              "SELECT c.id FROM DomainServices ds, IpAddressesCollections coll, IP_Addresses ip, certificates c "
            + "WHERE c.id=ip.ssl_certificate_id "
            + "AND ds.dom_id={0} "
            + "AND ds.type='website' "
            + "AND ds.ipCollectionId=coll.ipCollectionId "
            + "AND coll.ipAddressId=ip.id";
            // Only the 'website' service counts here, unlike IpDumper.GetDefaultCertsIds, which
            // covers every service of the domain; the query returns one id for each address that
            // has a certificate.
            using (PSASQLRecordSet rs = Db.query(
                String.Format(query, Db.escape(id))))
            {
                while (rs.next())
                {
                    certIds.Add(rs["id"]);
                }
            }
            return certIds;
        }
    }
}
