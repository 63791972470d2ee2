/*
 * Reads and writes product settings stored as values under one HKEY_LOCAL_MACHINE key, and reads
 * install directories from other registry keys. Setting getters that go through OpenConfigKey
 * return a default (Disabled, null or 0) when the key or value is missing, whereas the directory
 * and URI getters wrap any failure in an Exception with a descriptive message and the original as
 * inner exception. The debug flag is read once by the static constructor and afterwards lives only
 * in memory. Setters open the key for writing on each call and require it to already exist.
 */
using System;
using Microsoft.Win32;
using psaobsolete.LongPath;

namespace psacommon
{
	/// <summary>
	/// Collection of Path.. methoods for PSA configs.
	/// </summary>
	public class PSAConfig
	{
        protected static bool m_DebugMode;

        /// <summary>
        /// Runs once before first use of the class; any error, such as a non-integer Debug value
        /// failing the cast, leaves debug mode off.
        /// </summary>
        static PSAConfig()
        {
            // Check the debug mode (simple flag in Registry)
            try
            {
                // Set before any registry access so an early return or exception still leaves a
                // defined value.
                m_DebugMode = false;
                RegistryKey key = OpenConfigKey();
                if (key == null)
                    return;
                Object val = key.GetValue( "Debug" );
                // Any non-zero integer enables debug mode.
                if ( val != null )
                    m_DebugMode = ! (0 == (int)val);
            }
            catch
            {
                // ignore all errors
            }
        }

        /// <summary>
        /// Returns true if debug mode is set.
        /// </summary>
        /// <value></value>
        public static bool DebugMode
        {
            get
            {
                return m_DebugMode;
            }
            // Changes only the in-memory flag; the registry value is not written.
            set
            {
                m_DebugMode = value;
            }
        }

        protected static string ConfigKeyRoot
        {
            get
            {
                return @"SOFTWARE\Zalnotor\PSA Config\Config";
            }
        }

        /// <summary>
        /// Opens the key read-only; returns null when the key does not exist, which the getters
        /// below check.
        /// </summary>
        protected static RegistryKey OpenConfigKey()
        {
            // Re-creation of registry key on WIN64 causes the problems due
            // file virtualization limited to 32 bits buffers. See http://support.microsoft.com/kb/896459
            return Registry.LocalMachine.OpenSubKey( ConfigKeyRoot);
        }

        /// <summary>
        /// The stored integer is cast straight to the enum without range checking; a missing key or
        /// value gives Disabled.
        /// </summary>
        public static SpamFilterModes SpamFilterMode
        {
            get
            {
                RegistryKey key = OpenConfigKey();
                if ( key == null )
                    return SpamFilterModes.Disabled;
                Object val = key.GetValue( "SpamFilterMode" );
                if ( val == null )
                    return SpamFilterModes.Disabled;
                return (SpamFilterModes)( (int)val );
            }
            set
            {
                // OpenSubKey returns null if the key is missing, so this call then throws instead
                // of creating the key; the other setters behave the same.
                Registry.LocalMachine.OpenSubKey( ConfigKeyRoot, true ).SetValue( "SpamFilterMode", (int)value );
            }
        }

		public static string SpamFilterUserConfigsPath
		{
			get
			{
                RegistryKey key = OpenConfigKey();
                if ( key == null )
                    return null;
				return (string)key.GetValue("SpamFilterUserConfigsPath");
			}
			set
			{
				Registry.LocalMachine.OpenSubKey( ConfigKeyRoot, true ).SetValue( "SpamFilterUserConfigsPath", value );
			}
		}

		public static string SpamFilterUserConfigTemplateFile
		{
			get
			{
                RegistryKey key = OpenConfigKey();
                if ( key == null )
                    return null;
				return (string)key.GetValue("SpamFilterUserConfigTemplateFile");
			}
			set
			{
				Registry.LocalMachine.OpenSubKey( ConfigKeyRoot, true ).SetValue( "SpamFilterUserConfigTemplateFile", value );
			}
		}


		/// <summary>
		/// The registry value must be a DWORD, as the int cast throws otherwise; missing key or
		/// value reads as 0.
		/// </summary>
		public static int MaxSpamSize
		{
			get
			{
                RegistryKey key = OpenConfigKey();
                if ( key == null )
                    return 0;
                Object val = key.GetValue( "MaxSpamMailSize" );
                if ( val == null )
                    return 0;
                return (int)val;
			}
			set
			{
				Registry.LocalMachine.OpenSubKey( ConfigKeyRoot, true ).SetValue( "MaxSpamMailSize", value );
			}
		}

		public static int MaxSpamThreads
		{
			get
			{
                RegistryKey key = OpenConfigKey();
                if ( key == null )
                    return 0;
                Object val = key.GetValue( "MaxSpamThreads" );
                if ( val == null )
                    return 0;
                return (int)val;
			}
			set
			{
				Registry.LocalMachine.OpenSubKey( ConfigKeyRoot, true ).SetValue( "MaxSpamThreads", value );
			}
		}

		/// <summary>
		/// Two-step lookup: reads the CurrentVersion value, then the default value of the subkey
		/// named by it; a missing key surfaces as a wrapped exception.
		/// </summary>
		public static string PerlDirectory
		{
			get
			{
				try
				{
				    string pSAPerlVersion = (string)Registry.LocalMachine.OpenSubKey(@"SOFTWARE\ActiveState\ActivePerl").GetValue("CurrentVersion");
				    return (string)Registry.LocalMachine.OpenSubKey(@"SOFTWARE\ActiveState\ActivePerl\" + pSAPerlVersion).GetValue("");
				}
				catch(Exception e)
				{
					throw new Exception("Unable get perl directory: " + e.Message, e);
				}
			}
		}

		public static string ZalnotorPerlDirectory
		{
			get
			{
				try
				{
				    return (string)Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Zalnotor\Installer\ParallelsPerl").GetValue("INSTALLDIR");
				}
				catch(Exception e)
				{
					throw new Exception("Unable get perl directory: " + e.Message, e);
				}
			}
		}

		public static string SpamAssassinDirectory
		{
			get
			{
				try
				{
					return (string)Registry.LocalMachine.OpenSubKey(@"SOFTWARE\ZALNOTOR\Installer\SpamAssassin").GetValue("INSTALLDIR");
				}
				catch(Exception e)
				{
					throw new Exception("Unable get SpamAssassin directory: " + e.Message, e);
				}
			}
		}

		/// <summary>
		/// If ProductRootDirectory returns null, Path.Combine throws ArgumentNullException; the
		/// same holds for ProductPrivateTempDirectory.
		/// </summary>
		public static string ProductAdminDirectory
		{
			get
			{
				return System.IO.Path.Combine( ProductRootDirectory, @"admin" );
			}
		}

		public static string ProductPrivateTempDirectory
		{
			get
			{
				return System.IO.Path.Combine( ProductRootDirectory, @"PrivateTemp" );
			}
		}

		/// <summary>
		/// Returns null when the key exists but the value does not; a missing key throws inside the
		/// try and is wrapped.
		/// </summary>
		public static string ProductRootDirectory
		{
			get
			{
				try
				{
					return (string)Registry.LocalMachine.OpenSubKey(ConfigKeyRoot).GetValue("PRODUCT_ROOT_D");
				}
				catch(Exception e)
				{
					throw new Exception("Unable get product directory: " + e.Message, e);
				}
			}
		}	

		public static string UpdateURI
		{
			get
			{
				try
				{
					return (string)Registry.LocalMachine.OpenSubKey(ConfigKeyRoot).GetValue("UPDATER_CONFIG_URL");
				}
				catch(Exception e)
				{
					throw new Exception("Unable get product UpdateURI: " + e.Message, e);
				}
			}
			// Writes through a writable handle, unlike the read-only key used by the getter.
			set
			{
				Registry.LocalMachine.OpenSubKey( ConfigKeyRoot, true ).SetValue( "UPDATER_CONFIG_URL", value );
			}
		}	

		public static string VHostsRootDirectory
		{
			get
			{
				try
				{
					return (string)Registry.LocalMachine.OpenSubKey(ConfigKeyRoot).GetValue("HTTPD_VHOSTS_D");
				}
				catch(Exception e)
				{
					throw new Exception("Unable get vhosts directory: " + e.Message, e);
				}
			}
		}
	}
}
