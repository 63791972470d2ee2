namespace Legacy.Advapi32
{
	/// <summary>
	/// Kind of object named by GetNamedSecurityInfo and SetNamedSecurityInfo (Win32 SE_OBJECT_TYPE).
	/// </summary>
	public enum SE_OBJECT_TYPE
	{
		SE_UNKNOWN_OBJECT_TYPE = 0,
		SE_FILE_OBJECT,
		SE_SERVICE,
		SE_PRINTER,
		SE_REGISTRY_KEY,
		SE_LMSHARE,
		SE_KERNEL_OBJECT,
		SE_WINDOW_OBJECT,
		SE_DS_OBJECT,
		SE_DS_OBJECT_ALL,
		SE_PROVIDER_DEFINED_OBJECT,
		SE_WMIGUID_OBJECT,
		SE_REGISTRY_WOW64_32KEY
	}

	/// <summary>
	/// Parts of a security descriptor to read or write (Win32 SECURITY_INFORMATION bit flags).
	/// </summary>
	[System.Flags]
	public enum SECURITY_INFORMATION : uint
	{
		OWNER_SECURITY_INFORMATION = 0x00000001,
		GROUP_SECURITY_INFORMATION = 0x00000002,
		DACL_SECURITY_INFORMATION = 0x00000004,
		SACL_SECURITY_INFORMATION = 0x00000008,
		UNPROTECTED_SACL_SECURITY_INFORMATION = 0x10000000,
		UNPROTECTED_DACL_SECURITY_INFORMATION = 0x20000000,
		PROTECTED_SACL_SECURITY_INFORMATION = 0x40000000,
		PROTECTED_DACL_SECURITY_INFORMATION = 0x80000000
	}

	/// <summary>
	/// Kind of account a SID names, as the account lookups report it (Win32 SID_NAME_USE).
	/// </summary>
	public enum SID_NAME_USE
	{
		SidTypeUser = 1,
		SidTypeGroup,
		SidTypeDomain,
		SidTypeAlias,
		SidTypeWellKnownGroup,
		SidTypeDeletedAccount,
		SidTypeInvalid,
		SidTypeUnknown,
		SidTypeComputer,
		SidTypeLabel
	}
}
