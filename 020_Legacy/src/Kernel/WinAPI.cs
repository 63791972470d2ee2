using System;
using System.Runtime.InteropServices;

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
	}
}
