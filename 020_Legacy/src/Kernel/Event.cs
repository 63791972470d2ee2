/*
 * Declares kernel32 CreateEvent, which returns an event handle, or IntPtr.Zero on failure with the
 * reason in the last error.
 */
using System;
using System.Runtime.InteropServices;

namespace Legacy.Kernel
{
	public class Event
	{
		[DllImport("kernel32.dll", CharSet = CharSet.Auto, SetLastError = true)]
		public static extern IntPtr CreateEvent([In] IntPtr lpEventAttributes, [In] bool bManualReset, [In] bool bInitialState, [In] string lpName);
	}
}
