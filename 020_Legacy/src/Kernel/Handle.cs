/*
 * Exposes kernel32 CloseHandle for kernel handles, and LocalFree for memory that Windows functions
 * allocate for the caller.
 */
using System;
using System.Runtime.InteropServices;

namespace Legacy.Kernel
{
	public class Handle
	{
		[DllImport("kernel32.dll", CharSet = CharSet.Auto, SetLastError = true)]
		public static extern bool CloseHandle(IntPtr hObject);

		[DllImport("kernel32.dll", CharSet = CharSet.Auto, SetLastError = true)]
		public static extern IntPtr LocalFree(IntPtr hMem);
	}
}
