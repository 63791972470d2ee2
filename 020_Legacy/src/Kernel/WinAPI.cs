using System;
using System.Runtime.InteropServices;
using System.Threading;

namespace Legacy.Kernel
{
	public class WinAPI
	{
		[DllImport("kernel32.dll", CharSet = CharSet.Auto, SetLastError = true)]
		static extern bool GetDiskFreeSpaceEx(string lpDirectoryName, out long lpFreeBytesAvailableToCaller, out long lpTotalNumberOfBytes, out long lpTotalNumberOfFreeBytes);	

		/// <summary>
		/// Returns bytes free to the calling user, which can be less than the volume's total free
		/// bytes under quotas.
		/// </summary>
		public static long GetFreeDiskSpace(String path) {
			long freeBytesAvailable=0;
			long totalNumberOfBytes=0;
			long totalNumberOfFreeBytes=0;
			// The result is ignored, so a failed call returns 0.
			GetDiskFreeSpaceEx(path, out freeBytesAvailable, out totalNumberOfBytes, out totalNumberOfFreeBytes);
			return freeBytesAvailable;
		}

		/// <summary>
		/// A manual-reset event known by its name: another holder of the name (e.g. a process that
		/// wants a job to stop) sets it.
		/// </summary>
		public static ManualResetEvent CreateManualResetEvent(string name, bool initialState)
		{
			ManualResetEvent result = new ManualResetEvent(initialState);
			result.SafeWaitHandle = new EventWaitHandle(initialState, EventResetMode.ManualReset, name).SafeWaitHandle;
			return result;
		}
	}
}
