/*
 * Verifies a Windows user name and password with a network logon through Advapi32, then requires
 * the logged-on identity to be in the local Administrators role. The user name is first split into
 * login and domain. The token handle is closed whenever one was obtained.
 */
using System;
using System.Security.Principal;
using Legacy.Advapi32;
using Legacy.Kernel;
using System.ComponentModel;
using System.Runtime.InteropServices;
using ForeignMigratorCore.Logger;
using ForeignMigratorCore;
using System.Threading;

namespace WinAgent
{
	public sealed class CredentialsChecker :
		MarshalByRefObject, ICredentialsChecker
	{
		public void CheckCredentials(string user, string password)
		{
			IntPtr accessToken = IntPtr.Zero;
			try
			{
				string login = "";
				string domain = "";
				// Splits the account into login and domain, so "DOM\bob" and "bob@DOM" both log on
				// as bob in DOM.
				GetLoginAndDomainFromUserName(user, ref login, ref domain);
				if (!Security.LogonUser(login, domain, password, LogonType.LOGON32_LOGON_NETWORK,
					LogonProvider.LOGON32_PROVIDER_DEFAULT, ref accessToken))
				{
					// Each failed logon takes at least three seconds before the
					// invalid-credentials exception is thrown.
					Thread.Sleep(3000);
					Win32Exception ex = new Win32Exception(Marshal.GetLastWin32Error());
					Logger.Error(ex.Message);
					throw new InvalidUserLoginPasswordException();
				}
				// Role membership is judged from the token returned by the network logon.
				using (WindowsIdentity newId = new WindowsIdentity(accessToken))
				{
					WindowsPrincipal principal = new WindowsPrincipal(newId);
					if (!principal.IsInRole(WindowsBuiltInRole.Administrator))
						throw new UserIsNotAdministratorException();
				}
			}
			finally
			{
				// Runs on success and on failure, including when the role check throws.
				if (accessToken != IntPtr.Zero)
					Handle.CloseHandle(accessToken);
			}
		}

		private void GetLoginAndDomainFromUserName(string user, ref string login, ref string domain)
		{
			// The first backslash or '@' decides the form; a bare "bob" gets domain "." for the
			// local machine.
			int index = user.IndexOfAny(new char[] { '\\', '@' });
			if (index < 0)
			{
				login = user;
				domain = ".";
				return;
			}
			if (user[index] == '\\')
			{
				login = user.Substring(index + 1);
				domain = user.Substring(0, index);
				return;
			}
			login = user.Substring(0, index);
			domain = user.Substring(index + 1);
		}

	}
}
