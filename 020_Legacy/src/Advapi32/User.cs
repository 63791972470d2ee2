/*
 * Adds, deletes and checks for local user accounts through Netapi32. Each public method validates
 * the name where needed and calls the native function with a null server name, which targets the
 * local computer. It compares the returned status with NET_API_STATUS codes and reports any status
 * other than the expected ones as a Win32Exception. Add fills a USER_INFO_1 record with a fixed
 * privilege and fixed flags.
 */
using System;
using System.Runtime.InteropServices;
using System.ComponentModel;

namespace Legacy.Advapi32
{
  public static class User {
    #region Private methods (API)
    /// <summary>
    /// Returns the status code directly instead of throwing; a nonzero value means failure.
    /// </summary>
    [DllImport("Netapi32.dll", EntryPoint="NetUserDel", CharSet=CharSet.Unicode, SetLastError=true)]
    private static extern uint netUserDel(
      string servername,
      string username
    );
    /// <summary>
    /// When the call fails for an invalid parameter, param_err receives the index of the offending
    /// member of the record.
    /// </summary>
    [DllImport("Netapi32.dll", EntryPoint="NetUserAdd", CharSet=CharSet.Unicode, SetLastError=true)]
    private static extern uint netUserAdd(
      string servername,
      UserLevel level,
      ref USER_INFO_1 userInfo,
      out int param_err
    );
    /// <summary>
    /// The API allocates the buffer; it is released with netApiBufferFree whether or not the caller
    /// reads it.
    /// </summary>
    [DllImport("Netapi32.dll", EntryPoint="NetUserGetInfo", CharSet=CharSet.Unicode, SetLastError=true)]
    private static extern uint netUserGetInfo(
      string servername,
      string username,
      UserLevel level,
      out IntPtr BufPtr
    );
    [DllImport("Netapi32.dll", EntryPoint="NetApiBufferFree", CharSet=CharSet.Unicode, SetLastError=true)]
    private static extern uint netApiBufferFree(
      IntPtr BufPtr
    );
    #endregion

    #region Public methods
    /// <summary>
    /// Deletes the specified user.
    /// </summary>
    /// <param name="userName">Name of the user to delete.</param>
    public static void Delete(string userName) {
      // A null or empty name is rejected before any native call.
      if (String.IsNullOrEmpty(userName)) {
        throw new ArgumentException("User name is empty", "userName");
      }
      if (netUserDel(null, userName) != NET_API_STATUS.NERR_Success) {
        throw new Win32Exception(System.Runtime.InteropServices.Marshal.GetLastWin32Error());
      }
    }

    /// <summary>
    /// Adds the specified user with password.
    /// </summary>
    /// <param name="userName">User Name.</param>
    /// <param name="password">Password.</param>
    /// <param name="homeDir">Home dir.</param>
    /// <param name="comment">Comment.</param>
    public static void Add(string userName, string password, string homeDir, string comment) {
      if (String.IsNullOrEmpty(userName)) {
        throw new ArgumentException("User name is empty", "userName");
      }
      // ScriptPath and PasswordAge keep their defaults, null and 0.
      USER_INFO_1 ui = new USER_INFO_1();
      ui.Name = userName;
      ui.Password = password;
      ui.HomeDir = homeDir;
      ui.Comment = comment;
      // Ordinary user privilege, never guest or admin.
      ui.Priv = USER_PRIV.USER_PRIV_USER;
      // The user cannot change the password, and the password never expires: 0x0040 | 0x010000 =
      // 0x010040.
      ui.Flags = (UserFlag.UF_PASSWD_CANT_CHANGE | UserFlag.UF_DONT_EXPIRE_PASSWD);
      int paramErr;
      if (netUserAdd(null, UserLevel.USER_INFO_1, ref ui, out paramErr) != NET_API_STATUS.NERR_Success) {
        // paramErr becomes the exception message, so it identifies which field of the record was
        // rejected.
        throw new Win32Exception(System.Runtime.InteropServices.Marshal.GetLastWin32Error(), paramErr.ToString());
      }
    }

    /// <summary>
    /// Determines whether the specified user exist.
    /// </summary>
    /// <param name="userName">Name of the user.</param>
    /// <returns>
    /// 	<c>true</c> if the specified user exist; otherwise, <c>false</c>.
    /// </returns>
    public static bool Exists(string userName) {
      IntPtr pUserName;
      // Level 10 is used only to test for the account; the buffer contents are never read.
      uint res = netUserGetInfo(null, userName, UserLevel.USER_INFO_10, out pUserName);
      // The buffer is freed before the status is examined, so no path leaves it allocated.
      netApiBufferFree(pUserName);
      // Success returns true, user-not-found returns false, and every other status throws.
      switch (res) {
        case NET_API_STATUS.NERR_Success:
        case NET_API_STATUS.NERR_UserNotFound:
          return (res != NET_API_STATUS.NERR_UserNotFound);
        default:
          throw new Win32Exception(System.Runtime.InteropServices.Marshal.GetLastWin32Error());
      }
    }
    #endregion
    #region Supporting classes, structures & enums
    private class NERR {
      private const int Base = 2100;
      public const int Success = 0;
      public const int UserNotFound = (Base + 221);
      public const int UserExists = (Base + 224);
    }

    /// <summary>
    /// Status values as returned by the uint imports. For example, UserNotFound = 2100 + 221 =
    /// 2321.
    /// </summary>
    private static class NET_API_STATUS {
      private const uint NERR_Base = 2100;
      public const uint NERR_Success = 0;
      public const uint NERR_UserNotFound = (NERR_Base + 221);
      public const uint NERR_UserExists = (NERR_Base + 224);
      public const uint ERROR_INVALID_PARAMETER = 87;
    }

    /// <summary>
    /// Stored in USER_INFO_1.Priv; the uint base matches the native field width.
    /// </summary>
    private enum USER_PRIV : uint {
      USER_PRIV_GUEST = 0,
      USER_PRIV_USER = 1,
      USER_PRIV_ADMIN = 2,
      USER_PRIV_MASK = 3
    }

    /// <summary>
    /// The level picks the record layout the API reads or writes: Add uses 1, Exists uses 10.
    /// </summary>
    private enum UserLevel : int {
      USER_INFO_1 = 1,
      USER_INFO_2 = 2,
      USER_INFO_3 = 3,
      USER_INFO_4 = 4,
      USER_INFO_10 = 10
    }

    /// <summary>
    /// Fields follow the native record order. Strings are marshalled as pointers to UTF-16 text, so
    /// the order and types must not change.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet=CharSet.Unicode)]
    private struct USER_INFO_1 {
      [MarshalAs(UnmanagedType.LPWStr)]
      public string Name;
      [MarshalAs(UnmanagedType.LPWStr)]
      public string Password;
      public uint PasswordAge;
      public USER_PRIV Priv;
      [MarshalAs(UnmanagedType.LPWStr)]
      public string HomeDir;
      [MarshalAs(UnmanagedType.LPWStr)]
      public string Comment;
      public UserFlag Flags;
      [MarshalAs(UnmanagedType.LPWStr)]
      public string ScriptPath;
    }

    /// <summary>
    /// Bit flags for USER_INFO_1.Flags. The masks are unions of single bits; for example,
    /// UF_MACHINE_ACCOUNT_MASK = 0x0100 | 0x0200 | 0x0800 | 0x1000 | 0x2000 = 0x3B00.
    /// </summary>
    [Flags]
    private enum UserFlag : uint {
      UF_SCRIPT = 0x0001,
      UF_ACCOUNTDISABLE = 0x0002,
      UF_HOMEDIR_REQUIRED = 0x0008,
      UF_LOCKOUT = 0x0010,
      UF_PASSWD_NOTREQD = 0x0020,
      UF_PASSWD_CANT_CHANGE = 0x0040,
      UF_ENCRYPTED_TEXT_PASSWORD_ALLOWED = 0x0080,
      UF_TEMP_DUPLICATE_ACCOUNT = 0x0100,
      UF_NORMAL_ACCOUNT = 0x0200,
      UF_INTERDOMAIN_TRUST_ACCOUNT = 0x0800,
      UF_WORKSTATION_TRUST_ACCOUNT = 0x1000,
      UF_SERVER_TRUST_ACCOUNT = 0x2000,
      UF_MACHINE_ACCOUNT_MASK = (UF_TEMP_DUPLICATE_ACCOUNT | UF_NORMAL_ACCOUNT | UF_INTERDOMAIN_TRUST_ACCOUNT | UF_WORKSTATION_TRUST_ACCOUNT | UF_SERVER_TRUST_ACCOUNT),
      UF_ACCOUNT_TYPE_MASK = UF_MACHINE_ACCOUNT_MASK,
      UF_DONT_EXPIRE_PASSWD = 0x010000,
      UF_MNS_LOGON_ACCOUNT = 0x020000,
      UF_SMARTCARD_REQUIRED = 0x040000,
      UF_TRUSTED_FOR_DELEGATION = 0x080000,
      UF_NOT_DELEGATED = 0x100000,
      UF_USE_DES_KEY_ONLY = 0x200000,
      UF_DONT_REQUIRE_PREAUTH = 0x400000,
      UF_PASSWORD_EXPIRED = 0x800000,
      UF_TRUSTED_TO_AUTHENTICATE_FOR_DELEGATION = 0x1000000,
      UF_NO_AUTH_DATA_REQUIRED = 0x02000000,
      UF_PARTIAL_SECRETS_ACCOUNT = 0x04000000,
      UF_USE_AES_KEYS = 0x08000000,
      UF_SETTABLE_BITS = (UF_SCRIPT | UF_ACCOUNTDISABLE | UF_LOCKOUT | UF_HOMEDIR_REQUIRED | UF_PASSWD_NOTREQD |
        UF_PASSWD_CANT_CHANGE | UF_ACCOUNT_TYPE_MASK | UF_DONT_EXPIRE_PASSWD | UF_MNS_LOGON_ACCOUNT |
        UF_ENCRYPTED_TEXT_PASSWORD_ALLOWED | UF_SMARTCARD_REQUIRED | UF_TRUSTED_FOR_DELEGATION |
        UF_NOT_DELEGATED | UF_USE_DES_KEY_ONLY | UF_DONT_REQUIRE_PREAUTH | UF_PASSWORD_EXPIRED |
        UF_TRUSTED_TO_AUTHENTICATE_FOR_DELEGATION | UF_NO_AUTH_DATA_REQUIRED | UF_USE_DES_KEY_ONLY |
        UF_DONT_REQUIRE_PREAUTH | UF_PASSWORD_EXPIRED | UF_TRUSTED_TO_AUTHENTICATE_FOR_DELEGATION |
        UF_NO_AUTH_DATA_REQUIRED | UF_PARTIAL_SECRETS_ACCOUNT | UF_USE_AES_KEYS)
    }

    #endregion  
  }
}
