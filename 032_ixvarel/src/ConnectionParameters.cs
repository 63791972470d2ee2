/*
 * Decides whether a host name refers to the local machine. "localhost" in any case matches
 * directly, and other names are resolved through DNS, with lookup errors counted as not local. An
 * entry is local when it holds a single loopback address or shares any address with the entry
 * resolved for Environment.MachineName.
 */
using System;
using System.Net;

namespace ixvarel
{
    public static class ConnectionParameters
    {
        public static bool IsLocalhost(string hostname)
        {
            return IsLocalAddress(hostname);
        }

        public static bool IsLocalAddress(string hostname)
        {
            if ( string.IsNullOrEmpty( hostname ))
            {
                return false;
            }
            
            if (0 == string.Compare(hostname, "localhost", true))
            {
                return true;
            }

            try
            {
                return IsLocalAddress(Dns.GetHostEntry(hostname));
            }
            catch (Exception e)
            {
                Logger.Logger.Debug("ConnectionParameters::IsLocalAddress", e.Message);
                return false;
            }
        }

        /// <summary>
        /// Unlike the string overload, this one lets DNS errors from resolving the machine name
        /// reach its caller.
        /// </summary>
        public static bool IsLocalAddress(IPHostEntry entry)
        {
            if (null == entry || null == entry.AddressList)
            {
                return false;
            }

            // The loopback shortcut applies only to a single-address entry; in a longer list a
            // loopback address counts only if the machine's own entry lists it too.
            if (1 == entry.AddressList.Length)
            {
                // Check if the address is the loopback address
                if (entry.AddressList[0].Equals(IPAddress.Loopback) 
                 || entry.AddressList[0].Equals(IPAddress.IPv6Loopback)
                   )
                {
                    return true;
                }
            }

            // Get localhost name and host entry
            IPHostEntry localEntry = Dns.GetHostEntry(Environment.MachineName);

            // Compare IPs
            if (null != localEntry && null != localEntry.AddressList)
            {
                foreach (IPAddress ip1 in entry.AddressList)
                {
                    foreach (IPAddress ip2 in localEntry.AddressList)
                    {
                        // Check is this IP is one of local host
                        if (ip1.Equals(ip2))
                        {
                            return true;
                        }
                    }
                }
            }

            return false;
        }
    }
}
