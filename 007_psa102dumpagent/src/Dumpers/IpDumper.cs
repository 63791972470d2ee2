/*
 * Reads the IP addresses bound to an owner's services, and the SSL certificates on those
 * addresses, by joining DomainServices through IpAddressesCollections to IP_Addresses.
 * GetServiceIps returns raw address strings for one service type. DumpServiceIps wraps those
 * strings as schema Ip entries, each typed for the owning account. GetDefaultCertsIds returns
 * certificate ids across all of the owner's services. The domain and site dump objects and the
 * structure loader create a new instance for each call.
 */
using System;
using System.Collections.Generic;
using psadumpschema;
using psadumpagent;
using psadumpschema.Types;
using psa9dumpagent;
using psa9dumpagent.Dumpers;

namespace psa102dumpagent.Dumpers
{
    sealed class IpDumper : Dumper
    {
        public IpDumper(Psa9DumpAgent dumpAgent)
            : base(dumpAgent)
        {

        }

        public List<psadumpschema.Ip> DumpServiceIps(Site serviceOwner, psadumpschema.Types.ServiceType serviceType)
        {
            // Only Domain owners are dumped; any other Site yields null rather than an empty list,
            // and callers store that null as is.
            if (!(serviceOwner is Domain))
            {
                return null;
            }
            List<psadumpschema.Ip> ipDumpList = new List<psadumpschema.Ip>();
            // Any failure, including the account lookup, is logged as debug output, and the
            // entries built before it are still returned, so the dump goes on with a partial or
            // empty list.
            try
            {
                // The account is found from the domain's owner id, which is looked up by domain
                // name, and is then used to classify each address.
                string accountName = DumpEnv.PsaStructure.GetAccountNameFromId(DumpEnv.PsaStructure.GetDomainOwnerId(serviceOwner.name));
                foreach (string ipAddress in GetServiceIps(serviceOwner.id, serviceType))
                {
                    psadumpschema.Ip ipAddressDump = new psadumpschema.Ip();
                    ipAddressDump.ipAddress = new CIpAddress(ipAddress);
                    ipAddressDump.ipType = new psadumpschema.Types.IpTypeEntity(DumpEnv.PsaStructure.GetAccountIpType(accountName, ipAddress));
                    ipDumpList.Add(ipAddressDump);
                }
            }
            catch (Exception ex)
            {
                DumpEnv.addDebug(string.Format("Unable to dump IP addresses for {0} service", serviceType.ToString().ToLowerInvariant()), ex.ToString());
            }
            return ipDumpList;
        }

        public List<string> GetServiceIps(string serviceOwnerId, psadumpschema.Types.ServiceType serviceType)
        {
            List<string> ips = new List<string>();
            // The service type is matched by its lowercased enum name, so ServiceType.MAIL becomes
            // 'mail'; the query returns one row per address in that service's IP collection.
            using (PSASQLRecordSet rs = Db.query(string.Format(
                "SELECT `IP_Addresses`.`ip_address` " +
                "FROM `DomainServices`, `IpAddressesCollections`, `IP_Addresses` " +
                "WHERE `DomainServices`.`ipCollectionId` = `IpAddressesCollections`.`ipCollectionId` " +
                "AND `IpAddressesCollections`.`ipAddressId` = `IP_Addresses`.`id` " +
                "AND `DomainServices`.`dom_id` = {0} AND `DomainServices`.`type` = '{1}'", Db.escape(serviceOwnerId), Db.escape(serviceType.ToString().ToLowerInvariant()))))
            {
                while (rs.next())
                {
                    ips.Add(rs["ip_address"]);
                }
            }
            return ips;
        }

        /// <returns>default certificate of service owner(Website or siteIp) Id</returns>
        public List<string> GetDefaultCertsIds(string serviceOwnerId)
        {
            List<string> ids = new List<string>();
            // There is no service-type filter, so an address shared by several services gives its
            // certificate id once per service; duplicates are kept.
            using (PSASQLRecordSet rs = Db.query(String.Format(
                @"SELECT certificates.id
                FROM IP_Addresses, certificates, DomainServices, IpAddressesCollections
                WHERE DomainServices.ipCollectionId = IpAddressesCollections.ipCollectionId
                AND IpAddressesCollections.ipAddressId = IP_Addresses.id
                AND IP_Addresses.ssl_certificate_id = certificates.id
                AND DomainServices.dom_id = {0}", Db.escape(serviceOwnerId))))
            {
                while (rs.next())
                {
                    ids.Add(rs["id"]);
                }
            }
            return ids;   
        }
    }
}
