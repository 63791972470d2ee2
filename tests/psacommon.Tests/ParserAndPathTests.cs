/*
 * Tests the psacommon CmdArgsParser, the host-name helper of RemoteWinConnection, and FileUtils'
 * naming, relative-path and copy routines. FileUtilsTests creates a temp folder in its constructor
 * and deletes it in Dispose. xUnit builds a new instance for each test, so every test gets its own
 * empty folder. The parser and host-name tests work only on literal inputs.
 */
using System;
using System.IO;
using psacommon;
using Xunit;

namespace psacommon.Tests
{
	public class CmdArgsParserTests
	{
		[Fact]
		public void SplitsAtFirstEqualsAndKeepsBareNames()
		{
			// The split happens at the first '=', as elsewhere. -v and =x are stored as names with
			// null values. A name never given throws when read, while Index returns -1 for it.
			CmdArgsParser p = new CmdArgsParser(new[] { "prog.exe", "mode=backup", "-v", "filter=a=b", "=x" });
			Assert.Equal(5, p.Count);
			Assert.Equal("backup", p["mode"]);
			Assert.Equal("a=b", p["filter"]);
			Assert.True(p.Contains("-v"));
			Assert.Null(p["-v"]);
			Assert.Null(p["=x"]);
			Assert.Equal(3, p.Index("filter"));
			Assert.Equal(-1, p.Index("missing"));
			Assert.Throws<Exception>(() => p["missing"]);
		}

		[Fact]
		public void DuplicateNameThrowsButCaseDiffers()
		{
			Assert.Throws<ApplicationException>(() => new CmdArgsParser(new[] { "a=1", "a=2" }));
			// Names are compared case-sensitively, so a and A coexist without a duplicate error.
			CmdArgsParser p = new CmdArgsParser(new[] { "a=1", "A=2" });
			Assert.Equal("2", p["A"]);
		}

		[Fact]
		public void SetNamesMapsPositionsAfterProgramPath()
		{
			CmdArgsParser p = new CmdArgsParser(new[] { "prog.exe", "mailbox@example.test", "out.zip" });
			// Positions start after the program path at index 0, so only two of the three names
			// get values. extra is registered with null, but Count stays at the three raw
			// arguments.
			p.setNames(new[] { "mailbox", "file", "extra" });
			Assert.Equal("mailbox@example.test", p["mailbox"]);
			Assert.Equal("out.zip", p["file"]);
			Assert.True(p.Contains("extra"));
			Assert.Null(p["extra"]);
			Assert.Equal(3, p.Count);
		}
	}

	public class RemoteWinConnectionTests
	{
		[Theory]
		[InlineData(@"\\srv\share\dir", "srv")]
		[InlineData(@"\\srv", "srv")]
		public void HostNameIsTextAfterDoubleSlash(string path, string host)
		{
			// The host is the text between the leading double backslash and the next backslash, or
			// the rest of the string when there is none.
			Assert.Equal(host, RemoteWinConnection.GetHostName(path));
		}

		[Fact]
		public void LocalPathIsNotANetworkPath()
		{
			// A path without the leading double backslash is rejected with ArgumentException.
			Assert.Throws<ArgumentException>(() => RemoteWinConnection.GetHostName(@"C:\share\dir"));
		}
	}

	public class FileUtilsTests : IDisposable
	{
		readonly string dir = Path.Combine(Path.GetTempPath(), "psacommon-fu-" + Guid.NewGuid().ToString("N"));

		public FileUtilsTests() { Directory.CreateDirectory(dir); }
		public void Dispose() { Directory.Delete(dir, true); }

		[Fact]
		public void UniqueNameTakesNextFreeIndexAndCreatesFile()
		{
			string prefix = Path.Combine(dir, "dump");
			// Indexes start at 1, and the name is created on disk, so the next call finds [1]
			// taken and returns [2]. A missing parent folder surfaces as
			// DirectoryNotFoundException.
			string first = FileUtils.CreateUniqueName(prefix, ".xml");
			Assert.Equal(prefix + "[1].xml", first);
			Assert.True(File.Exists(first));
			Assert.Equal(prefix + "[2].xml", FileUtils.CreateUniqueName(prefix, ".xml"));
			Assert.Throws<DirectoryNotFoundException>(() => FileUtils.CreateUniqueName(Path.Combine(dir, "nodir", "dump"), ".xml"));
		}

		[Fact]
		public void TempNamesAreFreshFileAndDirectory()
		{
			// Two calls with the same prefix give different names, each created as a file ending
			// in .tmp. The directory variant creates the folder and uses the given suffix.
			string f1 = FileUtils.generateTempFileName(dir, "bk");
			string f2 = FileUtils.generateTempFileName(dir, "bk");
			Assert.NotEqual(f1, f2);
			Assert.True(File.Exists(f1) && File.Exists(f2));
			Assert.StartsWith(Path.Combine(dir, "bk"), f1);
			Assert.EndsWith(".tmp", f1);
			string d = FileUtils.generateTempDirName(dir, "bk", ".d");
			Assert.True(Directory.Exists(d));
			Assert.EndsWith(".d", d);
		}

		/// <summary>
		/// The path is made relative to the folder holding original: /a/b/f.txt gives /a/b, so
		/// /a/c/g.txt needs one ../ to reach /a, then c/g.txt. Case is ignored, and the same file
		/// gives an empty string.
		/// </summary>
		[Theory]
		[InlineData("/a/b/f.txt", "/a/c/g.txt", "../c/g.txt")]
		[InlineData("/a/f.txt", "/a/b/c/g.txt", "b/c/g.txt")]
		[InlineData("/a/b/c/f.txt", "/a/g.txt", "../../g.txt")]
		[InlineData("/A/B/f.txt", "/a/b/g.txt", "g.txt")]
		[InlineData("/a/b/f.txt", "/a/b/f.txt", "")]
		public void RelativePathFromFolderOfOriginal(string original, string path, string expected)
		{
			Assert.Equal(expected, FileUtils.ReletivePath(original, path));
		}

		[Fact]
		public void CopyDirectoryCopiesTreeAndHonoursOverwrite()
		{
			string src = Path.Combine(dir, "src"), dst = Path.Combine(dir, "dst");
			Directory.CreateDirectory(Path.Combine(src, "sub", "deep"));
			File.WriteAllText(Path.Combine(src, "top.txt"), "top");
			File.WriteAllText(Path.Combine(src, "sub", "deep", "in.txt"), "in");
			// The first copy recreates the nested folders. A second copy onto existing files
			// throws IOException unless overwrite is true, and a missing source gives
			// DirectoryNotFoundException.
			FileUtils.CopyDirectory(src, dst);
			Assert.Equal("top", File.ReadAllText(Path.Combine(dst, "top.txt")));
			Assert.Equal("in", File.ReadAllText(Path.Combine(dst, "sub", "deep", "in.txt")));

			File.WriteAllText(Path.Combine(src, "top.txt"), "new");
			Assert.Throws<IOException>(() => FileUtils.CopyDirectory(src, dst));
			FileUtils.CopyDirectory(src, dst, true);
			Assert.Equal("new", File.ReadAllText(Path.Combine(dst, "top.txt")));
			Assert.Throws<DirectoryNotFoundException>(() => FileUtils.CopyDirectory(Path.Combine(dir, "none"), dst));
		}
	}
}
