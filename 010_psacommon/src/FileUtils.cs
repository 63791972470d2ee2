/*
 * Creates uniquely named files and directories, builds relative paths and copies directory trees.
 * CreateUniqueName numbers names upward from 1, while the generateTemp methods start at a
 * clock-derived index and wrap around once; each returns only after the file or directory has been
 * created, so the name is taken when the caller gets it. ReletivePath and CopyDirectory are
 * independent helpers built on System.IO.
 */
using System;
using System.IO;

namespace psacommon
{
	public class FileUtils
	{
		/// <summary>
		/// Tries prefix + "[i]" + suffix for i from 1 to 999999, e.g. prefix C:\x\log and suffix
		/// .txt give C:\x\log[1].txt, then C:\x\log[2].txt.
		/// </summary>
		public static string CreateUniqueName(string prefix, string suffix)
		{
			for(int i=1;i<1000000;i++)
			{
				string name = prefix + string.Format( "[{0}]", i) + suffix;
				// The directory is checked on each attempt; a missing directory throws at once
				// instead of trying more indices.
				string dir = psaobsolete.LongPath.Path.GetDirectoryName( name);
				if ( ! psaobsolete.LongPath.Directory.Exists(dir)) 
				{
					throw new DirectoryNotFoundException( "Unable generate the unique file name by template " + 
						prefix + "[*]" + suffix + ": directory " + dir + " does not exist");
				}

				if ( ! psaobsolete.LongPath.File.Exists( name ) )
				{
					try{
						// CreateNew fails if the name already exists, so an empty file is created
						// and closed, and the returned name is reserved.
						using(FileStream f = psaobsolete.LongPath.File.CreateNew( name ) )
						{
							return name;
						}
					}catch( IOException )
					{
						// Try next index if this one is contained by another process.
					}
				}
			}
			// Reached only after all 999999 indices were taken or failed.
			throw new FileNotFoundException( "Unable generate the unique file name by template " + prefix + "[*]" + suffix);
		}


        /// <summary>
        /// Returns null when a file or directory of that name exists; otherwise creates an empty
        /// file, where an IOException from FileStream reaches the caller.
        /// </summary>
        protected static string generateTempFileName(string path, string preFix, string postFix, long curIndex)
        {
            string strpath = Path.Combine(path, preFix + curIndex.ToString() + postFix);
            // return null if it exists
            if ( File.Exists(strpath) || Directory.Exists( strpath ))
                return null;
            using ( FileStream f = new FileStream(strpath, FileMode.CreateNew) )
            {
                return strpath;
            }
        }

        public static string generateTempFileName(string path, string preFix, string postFix)
        {
            // The start index is the low 16 bits of the clock ticks (0 to 65535); e.g. 40000 tries
            // 40000 to 65534, then 0 to 39999, so indices 0 to 65534 are each tried once.
            long startRand = (DateTime.Now.Ticks & 0xffff);
            for( long i=startRand; i<0xffff; i++) 
            {
                string result = generateTempFileName(path, preFix, postFix, i);
                if(result != null) 
                    return result;
            }
            // Wraps around to cover the indices below the start.
            for( long i=0; i<startRand; i++) 
            {
                string result = generateTempFileName(path, preFix, postFix, i);
                if(result != null) 
                    return result;
            }
            throw new Exception("Can't generate temp filename in directory '" + path + "'");
        }

        public static string generateTempFileName(string path, string preFix)
        {
            return generateTempFileName( path, preFix, ".tmp" );
        }



        /// <summary>
        /// Same existence test as the file version, but creates a directory at the free name.
        /// </summary>
        protected static string generateTempDirName(string path, string preFix, string postFix, long curIndex)
        {
            string strpath = Path.Combine(path, preFix + curIndex.ToString() + postFix);
            // return null if it exists
            if ( Directory.Exists( strpath ) || File.Exists(strpath))
                return null;
            Directory.CreateDirectory(strpath);
            return strpath;
        }

        public static string generateTempDirName(string path, string preFix, string postFix)
        {
            long startRand = (DateTime.Now.Ticks & 0xffff);
            for( long i=startRand; i<0xffff; i++) 
            {
                string result = generateTempDirName(path, preFix, postFix, i);
                if(result != null) 
                    return result;
            }
            for( long i=0; i<startRand; i++) 
            {
                string result = generateTempDirName(path, preFix, postFix, i);
                if(result != null) 
                    return result;
            }
            throw new Exception("Can't generate temp filename in directory '" + path + "'");
        }

        public static string generateTempDirName(string path, string preFix)
        {
            return generateTempDirName( path, preFix, ".tmp" );
        }



        /// <summary>
        /// Turns both arguments into full paths, counts leading components that match
        /// case-insensitively, then adds one ".." for each remaining component of original except
        /// its last, followed by the rest of path. Example: C:\a\b\f.txt and C:\a\c\g.txt share 2
        /// components, giving ..\c\g.txt.
        /// </summary>
        public static string ReletivePath( string original, string path)
        {
            original = new FileInfo(original).FullName;
            path = new FileInfo(path).FullName;
            string[] originalItems = original.Split( System.IO.Path.DirectorySeparatorChar );
            string[] pathItems = path.Split( System.IO.Path.DirectorySeparatorChar );
            int pos = 0;
            for(; pos < originalItems.Length && pos < pathItems.Length; pos++ )
            {
                if( String.Compare(originalItems[pos], pathItems[pos], true) != 0 )
                    break;
            }
            // With no shared first component (for example different drives) the full form of path
            // is returned.
            if( pos == 0 ) // It's impossible to make relative path
                return path;
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            for(int i = pos; i < originalItems.Length - 1; i++ )
            {
                if( sb.Length != 0 )
                    sb.Append( System.IO.Path.DirectorySeparatorChar );
                sb.Append( ".." );
            }
            for(int i = pos; i < pathItems.Length; i++ )
            {
                if( sb.Length != 0 )
                    sb.Append( System.IO.Path.DirectorySeparatorChar );
                sb.Append( pathItems[i] );				
            }
            return sb.ToString();

        }

        public static void CopyDirectory(string source, string destination)
        {
            CopyDirectory(source, destination, false);
        }

        /// <summary>
        /// Creates destination if needed, copies the files in source, then recurses into each
        /// subdirectory; with overwrite false, File.Copy throws on an existing target file.
        /// </summary>
        public static void CopyDirectory(string source, string destination, bool overwrite)
        {
            if (!Directory.Exists(source))
            {
                throw new DirectoryNotFoundException(source);
            }
            Directory.CreateDirectory(destination);
            string[] files = Directory.GetFiles(source);
            foreach(string file in files)
            {
                File.Copy(file, Path.Combine(destination, Path.GetFileName(file)), overwrite);
            }
            {
                string[] directories = Directory.GetDirectories(source);
                foreach(string directory in directories)
                {
                    CopyDirectory(directory, Path.Combine(destination, Path.GetFileName(directory)), overwrite);
                }
            }
        }
	}
}
