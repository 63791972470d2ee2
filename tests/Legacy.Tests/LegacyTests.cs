/*
 * Checks the managed marshalling helpers of DnsApi and the argument check in User, none of which
 * reaches a native call. The DNS tests pin managed arrays so the helpers can read them through raw
 * pointers, as they would read native buffers.
 */
using System;
using System.Runtime.InteropServices;
using Legacy.Advapi32;
using Legacy.Network;
using Xunit;

namespace Legacy.Tests
{
	// Only the managed helpers run here; every other member of Legacy goes straight into a Windows DLL.
	public class DnsApiTests
	{
		[Fact]
		public void ServerListRoundTripsThroughCountedLayout()
		{
			uint[] servers = { 0x0100007F, 0x08080808 };
			// The converter puts a count first: two servers become {2, first, second}.
			uint[] counted = DnsApi.IntArrayToIPV4Array(servers);
			Assert.Equal(new uint[] { 2, 0x0100007F, 0x08080808 }, counted);
			// Pinning stops the garbage collector from moving the array while its address is read.
			// BufferToIntArray reads the count, then that many entries after it.
			GCHandle pin = GCHandle.Alloc(counted, GCHandleType.Pinned);
			try {
				Assert.Equal(servers, DnsApi.BufferToIntArray(pin.AddrOfPinnedObject()));
			} finally {
				pin.Free();
			}
		}

		[Fact]
		public void NoServersGiveNoList()
		{
			Assert.Null(DnsApi.IntArrayToIPV4Array(null));
			// Both null and an empty array give null, not a count-only array.
			Assert.Null(DnsApi.IntArrayToIPV4Array(new uint[0]));
		}

		[Fact]
		public void StringArraySkipsFirstSlot()
		{
			// Slot 0 stays zero because PtrToStringArray skips it. The two strings are unmanaged
			// copies, freed in finally after the array is unpinned.
			IntPtr[] slots = { IntPtr.Zero, Marshal.StringToHGlobalUni("ns1.example.test"), Marshal.StringToHGlobalUni("ns2.example.test") };
			GCHandle pin = GCHandle.Alloc(slots, GCHandleType.Pinned);
			try {
				Assert.Equal(new[] { "ns1.example.test", "ns2.example.test" }, DnsApi.PtrToStringArray(pin.AddrOfPinnedObject(), 2));
			} finally {
				pin.Free();
				Marshal.FreeHGlobal(slots[1]);
				Marshal.FreeHGlobal(slots[2]);
			}
		}
	}

	public class UserTests
	{
		// The name check runs before Netapi32 is reached.
		[Theory]
		[InlineData(null)]
		[InlineData("")]
		public void EmptyUserNameIsRefused(string name)
		{
			// ParamName must name the argument for both calls.
			Assert.Equal("userName", Assert.Throws<ArgumentException>(() => User.Add(name, "pw", null, null)).ParamName);
			Assert.Equal("userName", Assert.Throws<ArgumentException>(() => User.Delete(name)).ParamName);
		}
	}
}
