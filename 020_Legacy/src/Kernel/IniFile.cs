/*
 * Reads INI files through the kernel32 profile functions into managed strings, arrays and
 * dictionaries. Each reader allocates an unmanaged buffer sized in two-byte characters, calls the
 * API, copies out the result and frees the buffer in finally. The section-name and section readers
 * grow the buffer by 0x1000 characters while the API reports it full. They then walk a list of
 * null-terminated strings that ends with an empty one.
 */
using System;
using System.Collections;
using System.Collections.Specialized;
using System.Runtime.InteropServices;

namespace Legacy.Kernel
{
	public class IniFile
	{
		public const string KERNEL32 = "kernel32.dll"; 
		
		/// <summary>
		/// CharSet.Auto matches the Marshal.PtrToStringAuto call that reads this buffer, so both
		/// use the same encoding.
		/// </summary>
		[DllImport("kernel32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern UInt32 GetPrivateProfileString(string AppName, string KeyName, string Default, IntPtr ReturnedString, UInt32 nSize, string FileName);
		
		[DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern UInt32 GetPrivateProfileSectionNames(IntPtr lpszReturnBuffer, UInt32 Size, string FileName);

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern UInt32 GetPrivateProfileSection(string AppName, IntPtr lpReturnedString, UInt32 Size, string FileName);

		public static string GetStringFromIniFile(string Section, string Key, string DefaulValue, string FileName) {
			UInt32 BufferSize = 0x400;
			// 0x400 characters × 2 bytes = 2048 bytes; a longer value is cut to fit.
			IntPtr PtrMem = Marshal.AllocHGlobal((int)BufferSize * 2);
			try {
                // The returned length is ignored; when the key is missing, the API copies
                // DefaulValue into the buffer.
                GetPrivateProfileString(Section, Key, DefaulValue, PtrMem, BufferSize, FileName);
                return Marshal.PtrToStringAuto(PtrMem);
			} finally {
				Marshal.FreeHGlobal(PtrMem);
			}
		}

		public static string[] GetSectionNames(string FileName) {
			UInt32 BufferSize = 0x1000;
			IntPtr PtrMem = Marshal.AllocHGlobal((int)BufferSize * 2);
			try {
                UInt32 Char_Count = GetPrivateProfileSectionNames(PtrMem, BufferSize, FileName);
				// A full buffer comes back as size minus 2. For example, a 4096-character buffer
				// that is too small returns 4094, and the next try uses 8192 characters.
				while( Char_Count == (BufferSize - 2) )
				{
					Marshal.FreeHGlobal(PtrMem);
					// If the next allocation throws, finally frees a zero pointer rather than one
					// already freed.
					PtrMem = IntPtr.Zero;
					BufferSize += 0x1000;
					PtrMem = Marshal.AllocHGlobal((int)BufferSize * 2);
                    Char_Count = GetPrivateProfileSectionNames(PtrMem, BufferSize, FileName);
				}
				ArrayList SectionNames = new ArrayList();
				IntPtr ptr = PtrMem;
				// Char_Count bounds the walk, and an empty string marks the end of the list.
				while( Char_Count > 0 && Marshal.ReadInt16(ptr) != 0)
				{
					SectionNames.Add( Marshal.PtrToStringUni(ptr) );
					while( Marshal.ReadInt16(ptr) != 0 && Char_Count > 0)
					{
						// Advance by one UTF-16 character, which is 2 bytes.
						ptr = new IntPtr(ptr.ToInt64() + 2);
						Char_Count--;
					}
					// Step past the terminator of the current name.
					ptr = new IntPtr(ptr.ToInt64() + 2);
					Char_Count--;
				}
				return (string[])SectionNames.ToArray(typeof(string));
			} finally {
				Marshal.FreeHGlobal(PtrMem);
			}
		}
		
		public static StringDictionary GetSection(string Section, string FileName) {
			UInt32 BufferSize = 0x1000;
			IntPtr PtrMem = Marshal.AllocHGlobal((int)BufferSize * 2);
			try {
                UInt32 Char_Count = GetPrivateProfileSection(Section, PtrMem, BufferSize, FileName);
				while( Char_Count == (BufferSize - 2) )
				{
					Marshal.FreeHGlobal(PtrMem);
					PtrMem = IntPtr.Zero;
					BufferSize += 0x1000;
					PtrMem = Marshal.AllocHGlobal((int)BufferSize * 2);
                    Char_Count = GetPrivateProfileSection(Section, PtrMem, BufferSize, FileName);
				}
				StringDictionary RetDictionary = new StringDictionary();
				IntPtr ptr = PtrMem;
				while( Char_Count > 0 && Marshal.ReadInt16(ptr) != 0)
				{
					string RetLine = Marshal.PtrToStringUni(ptr);
					// Splits at the first '=' so values may contain '=': "a=b=c" gives key "a" and
					// value "b=c".
					int FirstEqualCharIndex = RetLine.IndexOf('=');
					if ( FirstEqualCharIndex >= 0 )
					{
						// The first occurrence wins; StringDictionary keys ignore case, so "Key"
						// and "key" collide.
						if ( !RetDictionary.ContainsKey( RetLine.Substring(0, FirstEqualCharIndex) ) )
							RetDictionary.Add( RetLine.Substring(0, FirstEqualCharIndex), RetLine.Substring(FirstEqualCharIndex + 1) );
					}
					else
					{
						// A line without '=' is stored as a key with a null value.
						if ( !RetDictionary.ContainsKey(RetLine) )
							RetDictionary.Add( RetLine, null );
					}
					while( Marshal.ReadInt16(ptr) != 0 && Char_Count > 0)
					{
						ptr = new IntPtr(ptr.ToInt64() + 2);
						Char_Count--;
					}
					ptr = new IntPtr(ptr.ToInt64() + 2);
					Char_Count--;
				}
				return RetDictionary;
			} finally {
				Marshal.FreeHGlobal(PtrMem);
			}
		}
	}
}
