using System;
using System.Runtime.InteropServices;

namespace Legacy.Network
{
    /// <summary>
    ///    Provide access to DNSAPI.DLL
    /// </summary>
    public class DnsApi
    {
        /// <summary>
        /// Config value for DnsQueryConfig that returns the DNS server list, readable with
        /// BufferToIntArray.
        /// </summary>
        public const int DnsConfigDnsServerList = 6;

        public const ushort DNS_TYPE_A        =0x0001;   //host address
        public const ushort DNS_TYPE_NS       =0x0002;    //authoritative name server
        public const ushort DNS_TYPE_MD       =0x0003;    //mail destination
        public const ushort DNS_TYPE_MF       =0x0004;    //mail forwarder
        public const ushort DNS_TYPE_CNAME    =0x0005;    //canonical name
        public const ushort DNS_TYPE_SOA      =0x0006;    //start of authority zone
        public const ushort DNS_TYPE_MB       =0x0007;    //mailbox domain name
        public const ushort DNS_TYPE_MG       =0x0008;    //mail group member
        public const ushort DNS_TYPE_MR       =0x0009;    //mail rename name
        public const ushort DNS_TYPE_NULL     =0x000a;    //null resource record
        public const ushort DNS_TYPE_WKS      =0x000b;    //well known service
        public const ushort DNS_TYPE_PTR      =0x000c;    //domain name pointer
        public const ushort DNS_TYPE_HINFO    =0x000d;    //host information
        public const ushort DNS_TYPE_MINFO    =0x000e;    //mailbox information
        public const ushort DNS_TYPE_MX       =0x000f;    //mail routing information
        public const ushort DNS_TYPE_TEXT     =0x0010;    //text strings
        public const ushort DNS_TYPE_RP       =0x0011;    //responsible person
        public const ushort DNS_TYPE_AFSDB    =0x0012;    //AFS cell database
        public const ushort DNS_TYPE_X25      =0x0013;    //X_25 calling address
        public const ushort DNS_TYPE_ISDN     =0x0014;    //ISDN calling address
        public const ushort DNS_TYPE_RT       =0x0015;    //router
        public const ushort DNS_TYPE_NSAP     =0x0016;    //nsap address
        public const ushort DNS_TYPE_NSAPPTR  =0x0017;    //domain name pointer
        public const ushort DNS_TYPE_SIG      =0x0018;    //security signature
        public const ushort DNS_TYPE_KEY      =0x0019;    //security key
        /// <summary>
        /// Declared int unlike its neighbours, so it needs a cast to ushort when passed to
        /// DnsQuery.
        /// </summary>
        public const int    DNS_TYPE_PX       =0x001a;    //X.400 mail mapping
        public const ushort DNS_TYPE_GPOS     =0x001b;    //geographical position
        public const ushort DNS_TYPE_AAAA     =0x001c;    //IP6 Address
        public const ushort DNS_TYPE_LOC      =0x001d;    //generalized location  
        public const ushort DNS_TYPE_NXT      =0x001e;    //next domain - OBSOLETE
        public const ushort DNS_TYPE_EID      =0x001f;    //endpoint identifier
        public const ushort DNS_TYPE_NIMLOC   =0x0020;    //nimrod locator
        public const ushort DNS_TYPE_SRV      =0x0021;    //server selection
        public const ushort DNS_TYPE_ATMA     =0x0022;    //ATM address
        public const ushort DNS_TYPE_NAPTR    =0x0023;    //naming authority pointer
        public const ushort DNS_TYPE_KX       =0x0024;    //key exchange
        public const ushort DNS_TYPE_CERT     =0x0025;    //certificate
        public const ushort DNS_TYPE_A6       =0x0026;    //a6
        public const ushort DNS_TYPE_DNAME    =0x0027;    //dname
        public const ushort DNS_TYPE_SINK     =0x0028;    //sink
        public const ushort DNS_TYPE_OPT      =0x0029;    //OPT

        public const ushort DNS_TYPE_UINFO    =0x0064;     //user (finger) info
        public const ushort DNS_TYPE_UID      =0x0065;     //user ID
        public const ushort DNS_TYPE_GID      =0x0066;     //group ID
        public const ushort DNS_TYPE_UNSPEC   =0x0067;     //Unspecified format (binary data)

        public const ushort DNS_TYPE_ADDRS    =0x00f8;     //all A/AAAA records, DNS server only.
        public const ushort DNS_TYPE_TKEY     =0x00f9;     //Transaction Key  
        public const ushort DNS_TYPE_TSIG     =0x00fa;     //Transaction Signature.

        public const ushort DNS_TYPE_IXFR     =0x00fb;     //incremental transfer request
        public const ushort DNS_TYPE_AXFR     =0x00fc;     //standard transfer request
        public const ushort DNS_TYPE_MAILB    =0x00fd;     //mailbox related RRs query
        public const ushort DNS_TYPE_MAILA    =0x00fe;     //mail agent RRs query
        public const ushort DNS_TYPE_ALL      =0x00ff;     //all records, client query only.
        /// <summary>
        /// Same value as DNS_TYPE_ALL.
        /// </summary>
        public const ushort DNS_TYPE_ANY      =0x00ff;     //all records,  client query only, 

        // Options
        public const uint DNS_QUERY_STANDARD						= 0x00000000;
        public const uint DNS_QUERY_ACCEPT_TRUNCATED_RESPONSE		= 0x00000001;
        public const uint DNS_QUERY_USE_TCP_ONLY					= 0x00000002;
        public const uint DNS_QUERY_NO_RECURSION					= 0x00000004;
        public const uint DNS_QUERY_BYPASS_CACHE					= 0x00000008;
        public const uint DNS_QUERY_NO_WIRE_QUERY					= 0x00000010;
        public const uint DNS_QUERY_NO_LOCAL_NAME					= 0x00000020;
        public const uint DNS_QUERY_NO_HOSTS_FILE					= 0x00000040;
        public const uint DNS_QUERY_NO_NETBT						= 0x00000080;
        public const uint DNS_QUERY_WIRE_ONLY						= 0x00000100;
        public const uint DNS_QUERY_RETURN_MESSAGE					= 0x00000200;
        public const uint DNS_QUERY_TREAT_AS_FQDN					= 0x00001000;
        public const uint DNS_QUERY_DONT_RESET_TTL_VALUES			= 0x00100000;
        /// <summary>
        /// Reserved bits; leave them clear in Options.
        /// </summary>
        public const uint DNS_QUERY_RESERVED						= 0xff000000;

        public const ushort DNS_CLASS_IN	       =0x0001;     // the Internet
        public const ushort DNS_CLASS_CS	       =0x0002;     // the CSNET class (Obsolete - used only for examples in some obsolete RFCs)
        public const ushort DNS_CLASS_CH	       =0x0003;     // the CHAOS class
        public const ushort DNS_CLASS_HS	       =0x0004;     // Hesiod [Dyer 87]

        /// <summary>
        /// Returns a Win32 status, zero on success. With Flags true the function allocates the
        /// buffer itself and writes its pointer into Buffer.
        /// </summary>
        [DllImport("dnsapi.dll", SetLastError = true)]
        public static extern int DnsQueryConfig(
                int Config,
                bool Flags,
                string AdapterName,
                IntPtr Reserved,
                ref IntPtr Buffer,
                ref uint BufferLength
            );

        /// <summary>
        /// Returns a DNS status, zero on success. The record list written to QueryResultSet must be
        /// released with DnsRecordListFree. Ip4Array takes the counted layout built by
        /// IntArrayToIPV4Array, or null for the system servers.
        /// </summary>
        [DllImport("dnsapi.dll", EntryPoint = "DnsQuery_W", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern int DnsQuery(
                string Name,
                ushort DnsType,
                uint Options,
                [MarshalAs(UnmanagedType.LPArray)] uint[] Ip4Array,
                ref IntPtr QueryResultSet,
                IntPtr Reserved
            );

        [DllImport("dnsapi.dll", SetLastError = true)]
        public static extern void DnsRecordListFree(
                IntPtr RecordList,
                int FreeType
            );

        /// <summary>
        /// Clears the local resolver cache for the whole machine, not just this process.
        /// </summary>
        [DllImport("dnsapi.dll", SetLastError = true)]
        public static extern void DnsFlushResolverCache();

        /// <summary>
        /// Reads a counted array: a 32-bit count followed by that many 32-bit addresses. Example:
        /// count 2 means values at byte offsets 4 and 8.
        /// </summary>
        public static unsafe uint[] BufferToIntArray(IntPtr buffer)
        {
            int size = Marshal.ReadInt32(buffer);
            uint[] addrArray = new uint[size];

	        for(int i=0; i<size; i++)
	            addrArray[i] = *(((uint*)buffer) + (i + 1));

	        return addrArray;
        }

        public static uint[] IntArrayToIPV4Array(uint[] array)
        {
            // Null or empty input yields null, which DnsQuery treats as no server list.
            if (array == null || array.Length == 0)
                return null;

            // Prefixes the count so the layout matches what BufferToIntArray reads; two addresses
            // give a three-element array.
            uint[] newArray = new uint[array.Length + 1];
	        newArray[0] = (uint)array.Length;
	        for (int i = 0; i < array.Length; i++)
                newArray[i + 1] = array[i];
	
            return newArray;
        }

        /// <summary>
        /// Reads Count string pointers that start one pointer-width past ptr, skipping the first
        /// slot.
        /// </summary>
        public static unsafe string[] PtrToStringArray(IntPtr ptr, int Count)
        {
            string[] Names = new string[Count];
            for (int i = 0; i < Count; i++)
                Names[i] = Marshal.PtrToStringUni(((IntPtr *)ptr)[i + 1]);
            return Names;
        }
    }
}
