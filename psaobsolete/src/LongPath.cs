using System.IO;

namespace psaobsolete.LongPath
{
	/// <summary>
	/// The migrator's long-path helpers: the same calls as System.IO, to which they hand on.
	/// </summary>
	public static class Path
	{
		public static string GetDirectoryName(string path)
		{
			return System.IO.Path.GetDirectoryName(path);
		}
	}

	public static class Directory
	{
		public static bool Exists(string path)
		{
			return System.IO.Directory.Exists(path);
		}
	}

	public static class File
	{
		public static bool Exists(string path)
		{
			return System.IO.File.Exists(path);
		}

		/// <summary>
		/// Fails with IOException when the file already exists.
		/// </summary>
		public static FileStream CreateNew(string path)
		{
			return new FileStream(path, FileMode.CreateNew);
		}
	}
}
