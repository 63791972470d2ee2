using System;
using System.IO;
using System.Text;
using ICSharpCode.SharpZipLib.Zip;

namespace psacontentfile
{
	/// <summary>
	/// How hard the zipper compresses its entries.
	/// </summary>
	public enum CompressionLevel
	{
		eCompressionLevel_BestSpeed = 1
	}

	/// <summary>
	/// Writes one zip file, entry by entry, as the entries are added.
	/// </summary>
	public class PSAZipper : IDisposable
	{
		private ZipOutputStream m_zip;

		/// <summary>
		/// Creates directory\name+extension (the extension with its dot, as Path.GetExtension
		/// gives it). volumeSize 0 writes one file; the migrator splits no archive into volumes.
		/// </summary>
		public PSAZipper(string directory, string name, string extension, CompressionLevel level, int volumeSize)
		{
			if (volumeSize != 0)
				throw new NotSupportedException("Zip volumes are not supported");

			m_zip = new ZipOutputStream(File.Create(Path.Combine(directory, name + extension)));
			m_zip.SetLevel((int)level);
		}

		public void addFileToZip(string entryName, string filePath)
		{
			using (FileStream file = File.OpenRead(filePath))
			{
				addEntry(entryName, file);
			}
		}

		public void addStringToZip(string entryName, string text)
		{
			using (MemoryStream content = new MemoryStream(Encoding.GetEncoding(28591).GetBytes(text)))
			{
				addEntry(entryName, content);
			}
		}

		private void addEntry(string entryName, Stream content)
		{
			ZipEntry entry = new ZipEntry(ZipEntry.CleanName(entryName));
			entry.DateTime = DateTime.Now;
			m_zip.PutNextEntry(entry);
			content.CopyTo(m_zip);
			m_zip.CloseEntry();
		}

		/// <summary>
		/// Writes the zip's directory and closes the file.
		/// </summary>
		public void close()
		{
			if (m_zip != null)
			{
				m_zip.Finish();
				m_zip.Close();
				m_zip = null;
			}
		}

		public void Dispose()
		{
			close();
		}
	}

	/// <summary>
	/// Reads the entries of a zip file by name.
	/// </summary>
	public class PSAUnZipper
	{
		private ZipFile m_zip;

		public void open(string fileName)
		{
			m_zip = new ZipFile(fileName);
		}

		public void ExtractToFile(string entryName, string filePath)
		{
			using (Stream entry = GetFileStream(entryName))
			using (FileStream file = File.Create(filePath))
			{
				entry.CopyTo(file);
			}
		}

		/// <summary>
		/// The entry's content; readable while the zip stays open.
		/// </summary>
		public Stream GetFileStream(string entryName)
		{
			if (m_zip == null)
				throw new InvalidOperationException("Zip file is not open");

			ZipEntry entry = m_zip.GetEntry(ZipEntry.CleanName(entryName));
			if (entry == null)
				throw new FileNotFoundException(string.Format("Entry '{0}' is not in the zip file '{1}'", entryName, m_zip.Name));
			return m_zip.GetInputStream(entry);
		}

		public void close()
		{
			if (m_zip != null)
			{
				m_zip.Close();
				m_zip = null;
			}
		}
	}
}
