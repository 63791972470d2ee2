/*
 * Declares kernel32 CreateMutex, which creates or opens a named mutex, and OpenMutex, which opens
 * an existing one; both return IntPtr.Zero on failure.
 */
using System;
using System.Runtime.InteropServices;

namespace Legacy.Kernel
{
	public class Mutex
	{
		[DllImport("kernel32.dll", CharSet = CharSet.Auto, SetLastError = true)]
		public static extern IntPtr CreateMutex([In] IntPtr lpMutexAttributes, [In] bool bInitialOwner, [In] string lpName);

		[DllImport("kernel32.dll", CharSet = CharSet.Auto, SetLastError = true)]
		public static extern IntPtr OpenMutex(uint dwDesiredAccess, bool bInheritHandle, string lpName);
	}
}
