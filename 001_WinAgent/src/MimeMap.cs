namespace WinAgent
{
	using System.Runtime.InteropServices;

	public sealed partial class HttpsRemoteFileSystemProvider
	{
		/// <summary>
		/// The MimeMap coclass interface of IIS's metabase type library: its default interface is
		/// IISMimeType, and MimeMapClass creates it.
		/// </summary>
		[ComImport]
		[Guid("9036B027-A780-11D0-9B3D-0080C710EF95")]
		[CoClass(typeof(MimeMapClass))]
		public interface MimeMap : IISMimeType
		{
		}
	}
}
