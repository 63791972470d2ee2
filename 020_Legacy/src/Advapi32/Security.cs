/*
 * Declares advapi32 functions for logging users on, starting processes under other credentials,
 * reading and setting object security, and converting SIDs and security descriptors, plus constant
 * classes for their flag and type arguments. Most members are bare P/Invoke signatures.
 * CreateProcessWithLogon is a wrapper: the native call fills a managed array, and the wrapper
 * copies it into an unmanaged block that the caller owns.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace Legacy.Advapi32
{
	public sealed class Security
	{
		/// <summary>
		/// Revision value to pass as StringSDRevision or RequestedStringSDRevision to the two
		/// descriptor conversion functions.
		/// </summary>
		public const uint SDDL_REVISION_1 = 1;

		/// <summary>
		/// On success the token argument receives a kernel handle, which Handle.CloseHandle can
		/// release; on false, Marshal.GetLastWin32Error gives the reason.
		/// </summary>
		[DllImport("advapi32.dll", SetLastError = true, CharSet=CharSet.Unicode)]
		public static extern bool LogonUser(string username, string domain, string password, int logonType, int logonProvider, ref IntPtr token);

		/// <summary>
		/// The out IntPtr receives the process information block, so its process and thread handles
		/// are the caller's to close; the block itself is freed with Marshal.FreeHGlobal.
		/// </summary>
		public static bool CreateProcessWithLogon(string username, string domain, string password, int dwLogonFlags, string lpApplicationName, string lpCommandLine, int dwCreationFlags, IntPtr lpEnvironment, string lpCurrentDirectory, IntPtr lpStartupInfo, out IntPtr lpProcessInfo)
		{
			// The native call fills this array as its process information block; four
			// pointer-sized slots cover its two handles and two ids.
			IntPtr[] info = new IntPtr[4];
			// An out parameter must be set on every path; zero on failure tells the caller there
			// is nothing to free.
			lpProcessInfo = IntPtr.Zero;
			// Returns before any allocation, so a failed call leaks nothing and the last Win32
			// error is still readable.
			if (!CreateProcessWithLogonNative(username, domain, password, dwLogonFlags, lpApplicationName, lpCommandLine, dwCreationFlags, lpEnvironment, lpCurrentDirectory, lpStartupInfo, info))
				return false;
			// Size in bytes is slots times pointer size: 4 × 8 = 32 in a 64-bit process, 4 × 4 =
			// 16 in a 32-bit one.
			lpProcessInfo = Marshal.AllocHGlobal(info.Length * IntPtr.Size);
			Marshal.Copy(info, 0, lpProcessInfo, info.Length);
			return true;
		}

		/// <summary>
		/// Private so callers go through the wrapper; the [Out] array is passed as a pointer to its
		/// first element, and the results are copied back after the call.
		/// </summary>
		[DllImport("advapi32.dll", EntryPoint = "CreateProcessWithLogonW", SetLastError = true, CharSet=CharSet.Unicode)]
		private static extern bool CreateProcessWithLogonNative(string username, string domain, string password, int dwLogonFlags, string lpApplicationName, string lpCommandLine, int dwCreationFlags, IntPtr lpEnvironment, string lpCurrentDirectory, IntPtr lpStartupInfo, [Out] IntPtr[] lpProcessInfo);

		/// <summary>
		/// Returns a Win32 error code directly (0 on success). The owner, group, DACL and SACL
		/// pointers point into pSecurityDescriptor, which is released with Handle.LocalFree.
		/// </summary>
		[DllImport("advapi32.dll", EntryPoint = "GetNamedSecurityInfoW", SetLastError = true, CharSet=CharSet.Unicode)]
		public static extern int GetNamedSecurityInfo(
					string pObjectName,
					SE_OBJECT_TYPE ObjectType, 
					SECURITY_INFORMATION SecurityInfo,
					out IntPtr pSidOwner,
					out IntPtr pSidGroup,
					out IntPtr pDacl,
					out IntPtr pSacl,
					out IntPtr pSecurityDescriptor
				);

		/// <summary>
		/// Also returns an error code directly; pointers for parts not selected by SecurityInfo may
		/// be IntPtr.Zero.
		/// </summary>
		[DllImport("advapi32.dll", EntryPoint = "SetNamedSecurityInfoW", SetLastError = true, CharSet=CharSet.Unicode)]
		public static extern int SetNamedSecurityInfo(
					string pObjectName, 
					SE_OBJECT_TYPE ObjectType, 
					SECURITY_INFORMATION SecurityInfo, 
					IntPtr psidOwner,
					IntPtr psidGroup,
					IntPtr pDacl, 
					IntPtr pSacl
				);

		[DllImport("advapi32.dll", EntryPoint = "SetFileSecurityW", SetLastError = true, CharSet=CharSet.Unicode)]
		public static extern bool SetFileSecurity(
					String lpFileName,
					SECURITY_INFORMATION SecurityInformation,
					IntPtr pSecurityDescriptor
				);

		/// <summary>
		/// cchName and cchReferencedDomainName count characters: on input, the builders'
		/// capacities; if they are too small, the call returns false and writes back the sizes
		/// needed.
		/// </summary>
		[DllImport("advapi32.dll", EntryPoint = "LookupAccountSidW", SetLastError = true, CharSet=CharSet.Unicode)]
		public static extern bool LookupAccountSID (
					string lpSystemName,
					[MarshalAs(UnmanagedType.LPArray)] byte[] Sid,
					StringBuilder lpName,
					ref uint cchName,
					StringBuilder ReferencedDomainName,
					ref uint cchReferencedDomainName,
					out SID_NAME_USE peUse
				);

		/// <summary>
		/// cbSid counts bytes, while each element of the char[] buffer takes two bytes.
		/// </summary>
		[DllImport("advapi32.dll", EntryPoint = "LookupAccountNameW", SetLastError = true, CharSet=CharSet.Unicode)]
		public static extern bool LookupAccountName (
					string lpSystemName,
					string lpAccountName,
					[MarshalAs(UnmanagedType.LPArray)] char[] Sid,
					ref Int32 cbSid,
					StringBuilder ReferencedDomainName,
					ref Int32 cchReferencedDomainName,
					out SID_NAME_USE peUse
				);
	
		/// <summary>
		/// The DACL pointer points inside the given descriptor and is not freed separately;
		/// lpbDaclPresent false means the descriptor has no DACL.
		/// </summary>
		[DllImport("advapi32.dll", SetLastError = true, CharSet=CharSet.Auto)]
		public static extern bool GetSecurityDescriptorDacl(
					IntPtr pSecurityDescriptor,
					out bool lpbDaclPresent,
					out IntPtr pDacl,
					out bool lpbDaclDefaulted
				);

		/// <summary>
		/// The string SID is allocated by the system; read it with Marshal.PtrToStringUni, then
		/// release it with Handle.LocalFree.
		/// </summary>
		[DllImport("advapi32.dll", EntryPoint = "ConvertSidToStringSidW", SetLastError = true, CharSet=CharSet.Unicode)]
		public static extern bool ConvertSidToStringSid(
					[MarshalAs(UnmanagedType.LPArray)] char[] pSID,
					out IntPtr ptrSid
				);

		/// <summary>
		/// The returned descriptor is allocated by the system and released with Handle.LocalFree.
		/// </summary>
		[DllImport("advapi32.dll", SetLastError = true, CharSet=CharSet.Auto)]
		public static extern bool ConvertStringSecurityDescriptorToSecurityDescriptor(
					string StringSecurityDescriptor,
					uint StringSDRevision,
					out IntPtr SecurityDescriptor,
					out ulong SecurityDescriptorSize
				);

		[DllImport("advapi32.dll", SetLastError = true, CharSet=CharSet.Auto)]
		public static extern bool ConvertSecurityDescriptorToStringSecurityDescriptor(
					IntPtr SecurityDescriptor,
					uint RequestedStringSDRevision, 
					SECURITY_INFORMATION SecurityInformation,
					out IntPtr StringSecurityDescriptor,
					out ulong StringSecurityDescriptorLen
				);
	}

	/// <summary>
	/// Values for the logonType argument of LogonUser.
	/// </summary>
	public class LogonType
	{
		public const int LOGON32_LOGON_INTERACTIVE      = 2; 
		public const int LOGON32_LOGON_NETWORK          = 3; 
		public const int LOGON32_LOGON_BATCH            = 4; 
		public const int LOGON32_LOGON_SERVICE          = 5; 
		public const int LOGON32_LOGON_UNLOCK           = 7;
		public const int LOGON32_LOGON_NETWORK_CLEARTEXT= 8;
		public const int LOGON32_LOGON_NEW_CREDENTIALS  = 9;
	}

	/// <summary>
	/// Values for the logonProvider argument of LogonUser.
	/// </summary>
	public class LogonProvider
	{
		public const int LOGON32_PROVIDER_DEFAULT       = 0;
		public const int LOGON32_PROVIDER_WINNT35       = 1;
		public const int LOGON32_PROVIDER_WINNT40       = 2;
		public const int LOGON32_PROVIDER_WINNT50       = 3;
	}
	
	/// <summary>
	/// Bit flags for dwCreationFlags of CreateProcessWithLogon; combine them with |.
	/// </summary>
	public class CreationFlags
	{
		public const int CREATE_DEFAULT_ERROR_MODE      = 0x04000000;
		public const int CREATE_NEW_CONSOLE             = 0x00000010;
		public const int CREATE_NEW_PROCESS_GROUP       = 0x00000200;
		public const int CREATE_SEPARATE_WOW_VDM        = 0x00000800;
		public const int CREATE_SUSPENDED               = 0x00000004;
		public const int CREATE_UNICODE_ENVIRONMENT     = 0x00000400;
	}

	/// <summary>
	/// Values for dwLogonFlags of CreateProcessWithLogon.
	/// </summary>
	public class LogonFlags
	{
		public const int LOGON_WITH_PROFILE             = 0x00000001;
		public const int LOGON_NETCREDENTIALS_ONLY      = 0x00000002;
	}
}
