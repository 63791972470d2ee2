/*
 * Provides the native interop declarations and helper routines behind a mixed managed and native
 * archiving component. It wraps native stream-buffer, exception, string, vector and locale
 * operations, and drives ZIP and TAR creation and extraction through psacontentfile types. Native
 * objects are reached by raw byte offsets, so every helper that touches a given type must agree on
 * its layout: strings are 24 bytes with the length at +16 and a capacity word at +20. Managed
 * objects are reached from native structures through a GCHandle kept in the structure's first
 * word, filled and read by matching Alloc, Set, Get and Free helpers. Module start-up and shutdown
 * share the counter ur, a reference-counted lock object, and encoded exit-callback lists that
 * _atexit_helper grows.
 */
using System;
using System.Security;
using System.Security.Permissions;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Runtime.InteropServices;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading;
using g;
using zalnotor.pmm_dotnet_proxy;

internal partial class Module1
{
    /// <summary>
    /// One-shot guard for DomainUnload: Interlocked.Exchange lets only the first unload
    /// notification through, and ResetDomainUnloading clears it again.
    /// </summary>
    [FixedAddressValueType]
    internal static int domainUnloading;

    /// <summary>
    /// Each of the four progress states A to D is only cleared to its default by its matching Reset
    /// method here.
    /// </summary>
    [FixedAddressValueType]
    internal static g.Progress.State progressStateA;

    [FixedAddressValueType]
    internal static bool moduleFlag;

    [FixedAddressValueType]
    internal static g.Progress.State progressStateB;

    /// <summary>
    /// DomainUnload does nothing while this is 0; ResetAppDomainInitialized puts it back to 0.
    /// </summary>
    [FixedAddressValueType]
    internal static int appDomainInitialized;

    [FixedAddressValueType]
    internal static g.Progress.State progressStateC;

    [FixedAddressValueType]
    internal static g.Progress.State progressStateD;

    /// <summary>
    /// Capacity of the per-domain exit list in 4-byte entries. _initatexit_app_domain sets it to
    /// 32, which matches its 128-byte block, and _atexit_helper raises it as the block grows.
    /// </summary>
    [FixedAddressValueType]
    internal static uint __exit_list_size_app_domain;

    /// <summary>
    /// Begin and end of the per-domain exit list. Both are always stored through EncodePointer, so
    /// they must go through DecodePointer before any arithmetic or dereference.
    /// </summary>
    [FixedAddressValueType]
    internal static unsafe delegate*<void>* __onexitbegin_app_domain;

    [FixedAddressValueType]
    internal static unsafe delegate*<void>* __onexitend_app_domain;

    /// <summary>
    /// Raw GCHandle value read by GetLockHandle; null means no handle, and GetLockHandle then
    /// returns null.
    /// </summary>
    [FixedAddressValueType]
    internal static unsafe void* lockHandle;

    /// <summary>
    /// Number of InitializeLock calls not yet matched by ReleaseLock. AddLockRef sets it back to 0
    /// whenever it has to create a new lock object.
    /// </summary>
    [FixedAddressValueType]
    internal static int lockRefCount;

    /// <summary>
    /// Reverses EncodePointer; _atexit_helper relies on it to turn the stored exit-list pointers
    /// back into usable addresses.
    /// </summary>
    [DllImport("KERNEL32.dll", EntryPoint = "DecodePointer")]
    [SuppressUnmanagedCodeSecurity]
    [SecurityCritical]
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    public static extern unsafe void* DecodePointer(void* Ptr);

    [DllImport("KERNEL32.dll", EntryPoint = "EncodePointer")]
    [SecurityCritical]
    [SuppressUnmanagedCodeSecurity]
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    public static extern unsafe void* EncodePointer(void* Ptr);

    /// <summary>
    /// Called on a container before its elements are destroyed or its storage is freed, as in
    /// ClearStringVector, TidyStringVector, TidyFormatItemVector, TidyDf and ClearDf.
    /// </summary>
    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void OrphanAll(std._Container_base0* p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe std.locale.id* ConstructLocaleId(std.locale.id *p0, uint p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void DestroyStreamBuffer(std.bm *p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int StreamBufferPut(std.bm *p0, sbyte p1);

    /// <summary>
    /// The read-area and write-area accessors from here on are what SeekOffset, Underflow,
    /// PutBackFail and ReleaseBuffer use on a boost.io.bt viewed as a std.bm.
    /// </summary>
    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe sbyte* GetReadPointer(std.bm *p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe sbyte* GetWritePointer(std.bm *p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void AdvanceReadPointer(std.bm *p0, int p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void AdvanceWritePointer(std.bm *p0, int p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe sbyte* GetReadBegin(std.bm *p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe sbyte* GetWriteBegin(std.bm *p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe sbyte* GetReadEnd(std.bm *p0);

    /// <summary>
    /// Arguments go in the order begin, current, end. Underflow passes the current begin and
    /// current pointer with a new end, which widens the readable range without moving the read
    /// position.
    /// </summary>
    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void SetReadArea(std.bm *p0, sbyte *p1, sbyte *p2, sbyte *p3);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe sbyte* GetWriteEnd(std.bm *p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void SetWriteArea(std.bm *p0, sbyte *p1, sbyte *p2);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe std.bm* ConstructStreamBuffer(std.bm *p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static extern unsafe bool TypeInfoEquals(type_info *p0, type_info *p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void ThrowBadAlloc();

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void ThrowLengthError(sbyte *p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe sbyte* ExceptionWhat(std.exception *p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int _strnicmp(sbyte *p0, sbyte *p1, uint p2);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe std.exception* ConstructException(std.exception *p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void ThrowOutOfRange(sbyte *p0);

    /// <summary>
    /// Takes a byte count. CloneCe, CloneAy and RegisterFacet check the result for null before
    /// constructing into it.
    /// </summary>
    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void* @new(uint p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void __CxxUnregisterExceptionObject(void *p0, int p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int __CxxQueryExceptionSize();

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int __CxxDetectRethrow(void *p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int __CxxRegisterExceptionObject(void *p0, void *p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int __CxxExceptionFilter(void *p0, void *p1, int p2, void *p3);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe std.exception* ConstructException(std.exception *p0, std.exception *p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe void _CxxThrowException(void *p0, _s__ThrowInfo *p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void DeleteArray(void *p0);

    /// <summary>
    /// Single-pointer release, used for whole blocks such as vector storage, tree nodes and cloned
    /// objects.
    /// </summary>
    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void delete(void *p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void DestroyException(std.exception *p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe std.exception* ConstructException(std.exception *p0, sbyte **p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void* memmove(void *p0, void *p1, uint p2);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int RpcStringFreeA(byte **p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int UuidToStringA(_GUID *p0, byte **p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int UuidCreate(_GUID *p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern int RevertToSelf();

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int ImpersonateLoggedOnUser(void *p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int ResetEvent(void *p0);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe uint WaitForMultipleObjects(uint p0, void **p1, int p2, uint p3);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void* CreateEventW(_SECURITY_ATTRIBUTES *p0, int p1, int p2, char *p3);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int LogonUserA(sbyte *p0, sbyte *p1, sbyte *p2, uint p3, uint p4, void **p5);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int CloseHandle(void *p0);

    /// <summary>
    /// A return value of 0 means the handle was already signaled. SignalWorkerAndWait depends on
    /// that to detect a failed worker.
    /// </summary>
    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe uint WaitForSingleObject(void *p0, uint p1);

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int SetEvent(void *p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe uint LocaleIdToIndex(std.locale.id *p0);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static extern unsafe bool CtypeIs(std.ap *p0, short p1, sbyte p2);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe sbyte CtypeWiden(std.ap *p0, sbyte p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe sbyte CtypeNarrow(std.ap *p0, sbyte p1, sbyte p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe uint GetFacetCategory(std.locale.facet **p0, std.locale *p1);

    [DllImport("", CallingConvention = CallingConvention.ThisCall, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe std.bad_cast* ConstructBadCast(std.bad_cast *p0, sbyte *p1);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe std.ao* cstr(std.ao *p0, std.aq *p1, uint p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe std.locale._Locimp* GetGlobalLocale();

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe std.locale._Locimp* InitLocale([MarshalAs(UnmanagedType.U1)] bool p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void EnterLockit(int p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void LeaveLockit(int p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void* memchr(void *p0, int p1, uint p2);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe void* _getFiberPtrId();

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void _amsg_exit(int p0);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void __security_init_cookie();

    [DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern void Sleep(uint p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern void _cexit();

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    [SuppressUnmanagedCodeSecurity]
    internal static extern unsafe int __FrameUnwindFilter(_EXCEPTION_POINTERS *p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    [SuppressUnmanagedCodeSecurity]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern void terminate();

    /// <summary>
    /// The two-argument overload has an empty body, so the catch blocks that call it after a failed
    /// in-place construction release nothing before they rethrow.
    /// </summary>
    internal unsafe static void delete(void *A_0, void *A_1)
    {
    }

    /// <summary>
    /// Every Destroy helper in this group casts its object to std.exception and calls
    /// DestroyException, so each of these exception types must have its std.exception part at
    /// offset 0.
    /// </summary>
    internal unsafe static void DestroyRuntimeError(std.runtime_error *self)
    {
        DestroyException((std.exception*)self);
    }

    internal unsafe static void DestroyBadFunctionCall(boost.bad_function_call *self)
    {
        DestroyException((std.exception*)self);
    }

    internal unsafe static void DestroyWrongArchiveException(WrongArchiveException *self)
    {
        DestroyException((std.exception*)self);
    }

    internal unsafe static void DestroyExtractPathTooLongException(ExtractPathTooLongException *self)
    {
        DestroyException((std.exception*)self);
    }

    /// <summary>
    /// Returns self and copies nothing from other, so assigning one Archiver to another leaves the
    /// target unchanged.
    /// </summary>
    internal unsafe static Archiver* AssignArchiver(Archiver *self, Archiver *other)
    {
        return self;
    }

    internal unsafe static void DestroyFormatError(boost.io.format_error *self)
    {
        DestroyException((std.exception*)self);
    }

    internal unsafe static void DestroyBadFormatString(boost.io.bad_format_string *self)
    {
        DestroyException((std.exception*)self);
    }

    internal unsafe static void DestroyTooFewArgs(boost.io.too_few_args *self)
    {
        DestroyException((std.exception*)self);
    }

    /// <summary>
    /// Maps the archive format to an unpacker. Both TAR forms use PSAUnTar, and true is passed only
    /// for TAR_GZ_FORMAT. Any other format value throws ArgumentException instead of returning
    /// null.
    /// </summary>
    internal static psacontentfile.IPSAUnpacker CreateUnpacker(ArchiveFormat format)
    {
        if (format == ArchiveFormat.ZIP_FORMAT)
        {
            return new psacontentfile.PSAUnZipper();
        }
        if (format == ArchiveFormat.TAR_FORMAT)
        {
            return new psacontentfile.PSAUnTar(false);
        }
        if (format == ArchiveFormat.TAR_GZ_FORMAT)
        {
            return new psacontentfile.PSAUnTar(true);
        }
        throw new ArgumentException("Unexpected archive format");
    }

    /// <summary>
    /// Walks a directory tree recursively and adds each file to the zip. Files go in before
    /// subdirectories, and every entry is named relative to the archive through the accumulated
    /// prefix.
    /// </summary>
    internal unsafe static void AddDirectoryToZip(ArchiverImpl *self, psacontentfile.PSAZipper zip, string dir, string prefix, Dictionary<string, string> contentRedirects)
    {
        string fileSystemName;
        // A non-empty prefix first gets its own directory entry. A null or empty prefix becomes ""
        // so that the Path.Combine calls below never receive null, which would throw
        // ArgumentNullException.
        if (!string.IsNullOrEmpty(prefix))
        {
            zip.addDirToZip(prefix, dir);
        }
        else
        {
            prefix = "";
        }
        string[] files = xl(self, dir, ArchiverImpl.ACTIONS.ADD_FILE);
        // If xl returns null and an exception is stored in the handle slot at offset 80, the walk
        // stops and leaves that exception in place. If xl returns null with no exception stored,
        // the file loop is skipped and subdirectories are still processed.
        if (files == null && GetException((cx*)((nint)self + 80)) != null)
        {
            return;
        }
        string arcName;
        if (files != null)
        {
            for (int i = 0; i < files.Length; i++)
            {
                // Only the last path component of each returned name is kept, then joined onto the
                // prefix for the entry name and onto dir for the disk path.
                fileSystemName = System.IO.Path.GetFileName(files[i]);
                arcName = System.IO.Path.Combine(prefix, fileSystemName);
                // The redirect key is the entry name, not the disk path. With prefix "a" and file
                // "x.txt" the key is Path.Combine("a", "x.txt"). If that key is present, the
                // content is read from the mapped path while the entry keeps its archive name.
                if (contentRedirects != null && contentRedirects.ContainsKey(arcName))
                {
                    fileSystemName = contentRedirects[arcName];
                }
                else
                {
                    fileSystemName = System.IO.Path.Combine(dir, fileSystemName);
                }
                AddFileToZip(self, zip, arcName, fileSystemName);
            }
        }
        string[] dirs = xl(self, dir, ArchiverImpl.ACTIONS.ADD_DIR);
        if (dirs != null)
        {
            for (int i = 0; i < dirs.Length; i++)
            {
                arcName = System.IO.Path.GetFileName(dirs[i]);
                // Both dir and prefix grow by the subdirectory name, so a top-level call with an
                // empty prefix produces entries such as "sub\file" for files inside "sub".
                AddDirectoryToZip(self, zip, System.IO.Path.Combine(dir, arcName), System.IO.Path.Combine(prefix, arcName), contentRedirects);
            }
        }
    }

    /// <summary>
    /// Adds one file only when xm(self, filePath, false) returns true; otherwise the file is
    /// skipped without an error. The FileStream held in the handle at offset 68 is the source.
    /// </summary>
    internal unsafe static void AddFileToZip(ArchiverImpl *self, psacontentfile.PSAZipper zip, string arcName, string filePath)
    {
        if (xm(self, filePath, false))
        {
            try
            {
                zip.addFileToZip(arcName, GetFileStream((cu*)((nint)self + 68)));
            }
            finally
            {
                // The stream is closed in finally, so it is closed even when addFileToZip throws.
                GetFileStream((cu*)((nint)self + 68)).Close();
            }
        }
    }

    /// <summary>
    /// Copies the current entry of the unpacker into the FileStream held at offset 68. Returns
    /// false without touching the stream when xm(self, filePath, true) returns false, and true once
    /// the copy loop ends.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool ExtractEntryToFile(ArchiverImpl *self, psacontentfile.IPSAUnpacker zip, string filePath)
    {
        if (!xm(self, filePath, true))
        {
            return false;
        }
        try
        {
            byte[] buffer = new byte[1024];
            long len;
            // Copying stops when read returns 0 or a negative value. If read returns at most 1024
            // bytes per call, a 2500-byte entry is written as 1024, 1024 and 452 bytes before the
            // final 0 ends the loop.
            while ((len = zip.read(buffer)) > 0L)
            {
                GetFileStream((cu*)((nint)self + 68)).Write(buffer, 0, (int)len);
            }
        }
        finally
        {
            // Closing in finally releases the output file even when read or Write throws, so no
            // handle to the partly written file stays open.
            GetFileStream((cu*)((nint)self + 68)).Close();
        }
        return true;
    }

    internal unsafe static void DestroyBoostException(boost.aw *self)
    {
        abh((boost.cf*)self);
    }

    /// <summary>
    /// Copy-constructs a string. The length and capacity words are zeroed first so that aah starts
    /// from a known state, then aag is given offset 0 and the maximum count uint.MaxValue.
    /// </summary>
    [SpecialName]
    internal unsafe static std.ao* ConstructString(std.ao *self, std.ao *_Right)
    {
        *(int*)((nint)self + 16) = 0;
        *(int*)((nint)self + 20) = 0;
        aah(self, false, 0U);
        aag(self, _Right, 0U, uint.MaxValue);
        return self;
    }

    internal unsafe static std.ao* ConstructString(std.ao *self, sbyte *_Ptr)
    {
        *(int*)((nint)self + 16) = 0;
        *(int*)((nint)self + 20) = 0;
        aah(self, false, 0U);
        uint count;
        // The length is found by scanning to the terminating zero byte. For "abc" the scan stops
        // at index 3 and count is 3; an empty string skips the scan and gives 0.
        if (*_Ptr != 0)
        {
            sbyte* end = _Ptr;
            do
            {
                end += 1;
            }
            while (*end != 0);
            count = (uint)(end - _Ptr);
        }
        else
        {
            count = 0U;
        }
        aag(self, _Ptr, count);
        return self;
    }

    internal unsafe static std.ao* MoveAssignString(std.ao *self, std.ao *_Right)
    {
        // The self check matters: on self-assignment, aah(self, true, 0) would run on the very
        // storage that MoveStringContents is about to read.
        if (self != _Right)
        {
            aah(self, true, 0U);
            MoveStringContents(self, _Right);
        }
        return self;
    }

    internal unsafe static void DestroyString(std.ao *self)
    {
        aah(self, true, 0U);
    }

    /// <summary>
    /// Picks _Right's characters using the capacity rule: a capacity word of 16 or more means the
    /// first word points to a separate buffer, and below 16 the characters sit inline at the
    /// object's start. Self's length from +16 and _Right's length are then passed to yp, and its
    /// result is returned.
    /// </summary>
    internal unsafe static int CompareString(std.ao *self, std.ao *_Right)
    {
        uint count = (uint)(*(int*)((nint)_Right + 16));
        sbyte* data;
        if ((uint)(*(int*)((nint)_Right + 20)) >= 16U)
        {
            data = *(sbyte**)_Right;
        }
        else
        {
            data = (sbyte*)_Right;
        }
        return yp(self, 0U, (uint)(*(int*)((nint)self + 16)), data, count);
    }

    internal unsafe static void DestroyWideString(std.aq *self)
    {
        aai(self, true, 0U);
    }

    /// <summary>
    /// Appends a moved copy of _Val to a vector of 24-byte strings. The vector keeps begin at +0,
    /// end at +4 and the end of capacity at +8.
    /// </summary>
    internal unsafe static void PushBackString(std.ar *self, std.ao *_Val)
    {
        std.ao* end = *(std.ao**)((nint)self + 4);
        // _Val may point into this vector's own storage, and growing through aan can move that
        // storage. So the element index is saved first and the source is recomputed from the new
        // begin. With begin 0x1000 and _Val 0x1030, the index is 0x30 / 24 = 2.
        bool inside = _Val < end && *(std.ao**)self <= _Val;
        if (inside)
        {
            nint index = ((nint)_Val - (nint)(*(std.ao**)self)) / 24;
            // Growth is requested only when end has reached the capacity end, which means the
            // vector is full.
            if (end == *(std.ao**)((nint)self + 8))
            {
                aan(self, 1U);
            }
            std.ao* source = (std.ao*)(index * 24 + (nint)(*(std.ao**)self));
            std.ao* target = *(std.ao**)((nint)self + 4);
            try
            {
                // The new slot is first made an empty string (length and capacity zeroed, then
                // aah), and only then receives _Val's contents. The end pointer moves by 24 only
                // after that succeeds.
                if (target != null)
                {
                    *(int*)((nint)target + 16) = 0;
                    *(int*)((nint)target + 20) = 0;
                    aah(target, false, 0U);
                    MoveStringContents(target, source);
                }
            }
            catch
            {
                delete(target, target);
                throw;
            }
            *(int*)((nint)self + 4) += 24;
            return;
        }
        // Same steps as above for a source outside the vector. Here _Val cannot move, so it is
        // used directly.
        if (end == *(std.ao**)((nint)self + 8))
        {
            aan(self, 1U);
        }
        std.ao* slot = *(std.ao**)((nint)self + 4);
        try
        {
            if (slot != null)
            {
                *(int*)((nint)slot + 16) = 0;
                *(int*)((nint)slot + 20) = 0;
                aah(slot, false, 0U);
                MoveStringContents(slot, _Val);
            }
        }
        catch
        {
            delete(slot, slot);
            throw;
        }
        *(int*)((nint)self + 4) += 24;
    }

    internal unsafe static void DestroyStringVector(std.ar *self)
    {
        TidyStringVector(self);
    }

    /// <summary>
    /// The first byte says whether the optional holds a locale, which lives at +4. When the byte is
    /// set, vk is called on the locale and the byte is cleared; otherwise nothing happens.
    /// </summary>
    internal unsafe static void ResetOptionalLocale(boost.bq *self)
    {
        if (*(sbyte*)self != 0)
        {
            std.locale* locale = (std.locale*)((nint)self + 4);
            vk(locale);
            *(sbyte*)self = 0;
        }
    }

    internal unsafe static void DestroyFormatItemVector(std.bs *self)
    {
        TidyFormatItemVector(self);
    }

    /// <summary>
    /// Disposes the currently held FileStream only when the new one is a different reference and
    /// the old one is non-null, then retargets the handle. Passing the same stream again does
    /// nothing.
    /// </summary>
    internal unsafe static void ResetFileStreamHandle(msclr.bw *self, System.IO.FileStream _new_ptr)
    {
        if (GetFileStream((cu*)self) != _new_ptr)
        {
            if (GetFileStream((cu*)self) != null)
            {
                IDisposable disposable = GetFileStream((cu*)self);
                if (disposable != null)
                {
                    disposable.Dispose();
                }
            }
            SetFileStreamHandle((cu*)self, _new_ptr);
        }
    }

    internal unsafe static void ResetStringHandle(msclr.bx *self, string _new_ptr)
    {
        // C# string != compares contents, so a new string equal in value to the held one leaves
        // the handle untouched. Strings are never disposed.
        if (GetString((cv*)self) != _new_ptr)
        {
            SetStringHandle((cv*)self, _new_ptr);
        }
    }

    /// <summary>
    /// Moves the exception out of _right: _right keeps its handle but its target becomes null.
    /// Self's first word is then overwritten with a newly allocated GCHandle to the exception.
    /// </summary>
    [SpecialName]
    internal unsafe static msclr.ca* MoveExceptionHandle(msclr.ca *self, msclr.ca *_right)
    {
        Exception ex = GetException((cx*)_right);
        SetException((cx*)_right, null);
        IntPtr pointer = (IntPtr)GCHandle.Alloc(ex);
        *(void**)self = pointer.ToPointer();
        return self;
    }

    /// <summary>
    /// Same pattern as ResetFileStreamHandle, except that the old exception is disposed only if it
    /// implements IDisposable.
    /// </summary>
    internal unsafe static void ResetExceptionHandle(msclr.ca *self, Exception _new_ptr)
    {
        if (GetException((cx*)self) != _new_ptr)
        {
            if (GetException((cx*)self) != null)
            {
                IDisposable disposable = GetException((cx*)self) as IDisposable;
                if (disposable != null)
                {
                    disposable.Dispose();
                }
            }
            SetException((cx*)self, _new_ptr);
        }
    }

    /// <summary>
    /// The first word owns a heap-allocated string vector. A null pointer means there is nothing to
    /// do; otherwise the elements and storage are released first, then the vector block itself.
    /// </summary>
    internal unsafe static void DeleteOwnedStringVector(std.cd *self)
    {
        std.ar* vector = *(std.ar**)self;
        if (vector != null)
        {
            TidyStringVector(vector);
            delete(vector);
        }
    }

    /// <summary>
    /// Same append logic as PushBackString for 8-byte elements, so the index uses a shift by 3.
    /// With begin 0x2000 and _Val 0x2010 the index is 2. The value is copied before end moves by 8.
    /// </summary>
    internal unsafe static void PushBackInt64(std.au *self, long *_Val)
    {
        long* end = *(long**)((nint)self + 4);
        bool inside = _Val < end && *(long**)self <= _Val;
        if (inside)
        {
            nint index = ((nint)_Val - (nint)(*(long**)self)) >> 3;
            if (end == *(long**)((nint)self + 8))
            {
                abf(self, 1U);
            }
            long* source = (long*)(index * 8 + (nint)(*(long**)self));
            long* target = *(long**)((nint)self + 4);
            try
            {
                if (target != null)
                {
                    *target = *source;
                }
            }
            catch
            {
                delete(target, target);
                throw;
            }
            *(int*)((nint)self + 4) += 8;
            return;
        }
        if (end == *(long**)((nint)self + 8))
        {
            abf(self, 1U);
        }
        long* slot = *(long**)((nint)self + 4);
        try
        {
            if (slot != null)
            {
                *slot = *_Val;
            }
        }
        catch
        {
            delete(slot, slot);
            throw;
        }
        *(int*)((nint)self + 4) += 8;
    }

    /// <summary>
    /// Allocates a 252-byte block and constructs a copy into it with zl. A null allocation yields
    /// null, and if zl throws, the block is freed before the exception propagates.
    /// </summary>
    internal unsafe static zalnotor.ce* CloneCe(zalnotor.ce *self)
    {
        zalnotor.ce* copy = (zalnotor.ce*)@new(252U);
        zalnotor.ce* result;
        try
        {
            if (copy != null)
            {
                result = zl(copy, self);
            }
            else
            {
                result = null;
            }
        }
        catch
        {
            delete(copy);
            throw;
        }
        return result;
    }

    /// <summary>
    /// Same as CloneCe with a 248-byte block built by xr.
    /// </summary>
    internal unsafe static zalnotor.ay* CloneAy(zalnotor.ay *self)
    {
        zalnotor.ay* copy = (zalnotor.ay*)@new(248U);
        zalnotor.ay* result;
        try
        {
            if (copy != null)
            {
                result = xr(copy, self);
            }
            else
            {
                result = null;
            }
        }
        catch
        {
            delete(copy);
            throw;
        }
        return result;
    }

    internal unsafe static int GetAyValue(zalnotor.ay *self)
    {
        // Offset 244 is the last 4 bytes of the 248-byte object that CloneAy allocates.
        return *(int*)((nint)self + 244);
    }

    internal unsafe static void DestroyArchiverImplHolder(std.ch *self)
    {
        DeleteArchiverImpl(self);
    }

    internal unsafe static void FreeTreeHead(std.ci *self)
    {
        delete(*(void**)self);
    }

    /// <summary>
    /// Moves _Right's characters into self and leaves _Right reset by aah(_Right, false, 0).
    /// </summary>
    internal unsafe static void MoveStringContents(std.ao *self, std.ao *_Right)
    {
        // Inline case, with capacity below 16: the bytes are copied together with the terminator.
        // A length of 5 copies 6 bytes.
        if ((uint)(*(int*)((nint)_Right + 20)) < 16U)
        {
            uint size = (uint)(*(int*)((nint)_Right + 16) + 1);
            if (size != 0U)
            {
                memmove(self, _Right, size);
            }
        }
        else
        {
            try
            {
                // Heap case: self takes over _Right's buffer pointer, and _Right's first word is
                // zeroed so the buffer has a single owner.
                if (self != null)
                {
                    *(sbyte**)self = *(sbyte**)_Right;
                }
            }
            catch
            {
                delete(self, self);
                throw;
            }
            *(int*)_Right = 0;
        }
        *(int*)((nint)self + 16) = *(int*)((nint)_Right + 16);
        *(int*)((nint)self + 20) = *(int*)((nint)_Right + 20);
        aah(_Right, false, 0U);
    }

    /// <summary>
    /// Destroys every element but keeps the storage: end is set back to begin and the capacity is
    /// kept.
    /// </summary>
    internal unsafe static void ClearStringVector(std.ar *self)
    {
        OrphanAll((std._Container_base0*)self);
        DestroyStringRange(self, *(std.ao**)self, *(std.ao**)((nint)self + 4));
        *(int*)((nint)self + 4) = *(int*)self;
    }

    /// <summary>
    /// Steps through the range in 24-byte strides and calls aah(..., true, 0) on each string. An
    /// empty range does nothing, and _Last must be reachable from _First in whole 24-byte steps.
    /// </summary>
    internal unsafe static void DestroyStringRange(std.ar *self, std.ao *_First, std.ao *_Last)
    {
        if (_First != _Last)
        {
            std.ao* current = _First;
            do
            {
                aah(current, true, 0U);
                current = (std.ao*)((nint)current + 24);
            }
            while (current != _Last);
        }
    }

    internal unsafe static void TidyStringVector(std.ar *self)
    {
        // A null begin pointer means no storage, and then nothing happens. Otherwise the elements
        // are destroyed, the block is freed, and all three pointers are zeroed, so a second call
        // does nothing.
        if (*(int*)self != 0)
        {
            OrphanAll((std._Container_base0*)self);
            DestroyStringRange(self, *(std.ao**)self, *(std.ao**)((nint)self + 4));
            delete(*(void**)self);
            *(int*)self = 0;
            *(int*)((nint)self + 4) = 0;
            *(int*)((nint)self + 8) = 0;
        }
    }

    internal unsafe static void TidyCq(std.cq *self)
    {
        TidyDf((std.df*)self);
    }

    /// <summary>
    /// Same as TidyStringVector for 112-byte format items, which DestroyFormatItemRange destroys
    /// through agk.
    /// </summary>
    internal unsafe static void TidyFormatItemVector(std.bs *self)
    {
        if (*(int*)self != 0)
        {
            OrphanAll((std._Container_base0*)self);
            DestroyFormatItemRange(self, *(boost.io.detail.dg**)self, *(boost.io.detail.dg**)((nint)self + 4));
            delete(*(void**)self);
            *(int*)self = 0;
            *(int*)((nint)self + 4) = 0;
            *(int*)((nint)self + 8) = 0;
        }
    }

    /// <summary>
    /// The iterator's only field is the element pointer; the container argument is not stored.
    /// </summary>
    internal unsafe static std.bp* ConstructStringVectorIterator(std.bp *self, std.ao *_Parg, std._Container_base0 *_Pvector)
    {
        *(std.ao**)self = _Parg;
        return self;
    }

    /// <summary>
    /// Every handle helper below reads the GCHandle from the first word as a 32-bit integer. Free
    /// writes 0 there, and converting a zero IntPtr back to a GCHandle throws
    /// InvalidOperationException, so Get and Set must not be called after Free.
    /// </summary>
    [SecurityCritical]
    [DebuggerStepThrough]
    internal unsafe static void FreeFileStreamHandle(cu *self)
    {
        IntPtr pointer = new IntPtr(*(int*)self);
        GCHandle handle = (GCHandle)pointer;
        handle.Free();
        *(int*)self = 0;
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal unsafe static cu* SetFileStreamHandle(cu *self, System.IO.FileStream t)
    {
        // Changes only the handle's target and keeps the handle itself, so Set can be called any
        // number of times between one Alloc and one Free.
        IntPtr pointer = new IntPtr(*(int*)self);
        GCHandle handle = (GCHandle)pointer;
        handle.Target = t;
        return self;
    }

    [SecuritySafeCritical]
    internal unsafe static System.IO.FileStream GetFileStream(cu *self)
    {
        // Throws InvalidCastException if the handle's target is an object that is not a
        // FileStream; a null target gives null.
        IntPtr pointer = new IntPtr(*(int*)self);
        GCHandle handle = (GCHandle)pointer;
        return (System.IO.FileStream)handle.Target;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal unsafe static void FreeStringHandle(cv *self)
    {
        IntPtr pointer = new IntPtr(*(int*)self);
        GCHandle handle = (GCHandle)pointer;
        handle.Free();
        *(int*)self = 0;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal unsafe static cv* SetStringHandle(cv *self, string t)
    {
        IntPtr pointer = new IntPtr(*(int*)self);
        GCHandle handle = (GCHandle)pointer;
        handle.Target = t;
        return self;
    }

    [SecuritySafeCritical]
    internal unsafe static string GetString(cv *self)
    {
        IntPtr pointer = new IntPtr(*(int*)self);
        GCHandle handle = (GCHandle)pointer;
        return (string)handle.Target;
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal unsafe static void FreeObjectHandle(cw *self)
    {
        IntPtr pointer = new IntPtr(*(int*)self);
        GCHandle handle = (GCHandle)pointer;
        handle.Free();
        *(int*)self = 0;
    }

    [SecuritySafeCritical]
    internal unsafe static object GetObject(cw *self)
    {
        IntPtr pointer = new IntPtr(*(int*)self);
        GCHandle handle = (GCHandle)pointer;
        return handle.Target;
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal unsafe static void FreeExceptionHandle(cx *self)
    {
        IntPtr pointer = new IntPtr(*(int*)self);
        GCHandle handle = (GCHandle)pointer;
        handle.Free();
        *(int*)self = 0;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal unsafe static cx* SetException(cx *self, Exception t)
    {
        IntPtr pointer = new IntPtr(*(int*)self);
        GCHandle handle = (GCHandle)pointer;
        handle.Target = t;
        return self;
    }

    [SecuritySafeCritical]
    internal unsafe static Exception GetException(cx *self)
    {
        IntPtr pointer = new IntPtr(*(int*)self);
        GCHandle handle = (GCHandle)pointer;
        return (Exception)handle.Target;
    }

    internal unsafe static void DeleteArchiverImpl(std.ch *self)
    {
        // The holder's first word owns the ArchiverImpl. wz runs before the memory is released,
        // and a null pointer skips both.
        ArchiverImpl* impl = *(ArchiverImpl**)self;
        if (impl != null)
        {
            wz(impl);
            delete(impl);
        }
    }

    [SpecialName]
    internal unsafe static boost.tuples.de* AssignTuple(boost.tuples.de *self, boost.tuples.de *other)
    {
        *(int*)self = *(int*)other;
        return self;
    }

    internal unsafe static std.ao* AssignString(std.ao *self, std.ao *_Right)
    {
        // The self check keeps aag from reading a source it is overwriting during self-assignment.
        if (self != _Right)
        {
            aag(self, _Right, 0U, uint.MaxValue);
        }
        return self;
    }

    internal unsafe static void DestroyDf(std.df *self)
    {
        TidyDf(self);
    }

    /// <summary>
    /// Destroys each 112-byte format item with agk. An empty range does nothing.
    /// </summary>
    internal unsafe static void DestroyFormatItemRange(std.bs *self, boost.io.detail.dg *_First, boost.io.detail.dg *_Last)
    {
        if (_First != _Last)
        {
            boost.io.detail.dg* current = _First;
            do
            {
                agk(current);
                current = (boost.io.detail.dg*)((nint)current + 112);
            }
            while (current != _Last);
        }
    }

    internal unsafe static std.af* ConstructStringIterator(std.af *self, sbyte *_Parg, std._Container_base0 *_Pstring)
    {
        *(sbyte**)self = _Parg;
        return self;
    }

    /// <summary>
    /// Both words are zeroed before acn runs, then offset 0 is set to what acn returns.
    /// </summary>
    internal unsafe static std.ci* ConstructTree(std.ci *self, std.cr *tag, std.cn *_Al)
    {
        *(int*)self = 0;
        *(int*)((nint)self + 4) = 0;
        *(int*)self = (int)acn((std.ct*)self);
        return self;
    }

    internal unsafe static void FreeNode(std.ct *self, std.di *_Pnode)
    {
        delete(_Pnode);
    }

    internal unsafe static void ResetObjectHandle(msclr.bz* self, object _new_ptr)
    {
        // Same reset pattern as ResetExceptionHandle, for an arbitrary object: the old target is
        // disposed only if it is a different, non-null IDisposable.
        if (GetObject((cw*)self) != _new_ptr)
        {
            if (GetObject((cw*)self) != null)
            {
                IDisposable disposable = GetObject((cw*)self) as IDisposable;
                if (disposable != null)
                {
                    disposable.Dispose();
                }
            }
            SetObjectHandle((cw*)self, _new_ptr);
        }
    }

    internal unsafe static void TidyDf(std.df *self)
    {
        // Frees the storage and zeroes begin, end and capacity end without destroying each
        // element, unlike TidyStringVector. A null begin does nothing.
        if (*(int*)self != 0)
        {
            OrphanAll((std._Container_base0*)self);
            delete(*(void**)self);
            *(int*)self = 0;
            *(int*)((nint)self + 4) = 0;
            *(int*)((nint)self + 8) = 0;
        }
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal unsafe static cw* SetObjectHandle(cw *self, object t)
    {
        IntPtr pointer = new IntPtr(*(int*)self);
        GCHandle handle = (GCHandle)pointer;
        handle.Target = t;
        return self;
    }

    /// <summary>
    /// Releases a tree rooted at _Rootnode. The node's byte at +13 being nonzero marks the sentinel
    /// where the walk stops. Each node recurses into its child at +8, moves on to its child at +0,
    /// releases the string at +16 and frees the node.
    /// </summary>
    internal unsafe static void EraseTree(std.bv *self, std.di *_Rootnode)
    {
        std.di* node = _Rootnode;
        if (*(sbyte*)((nint)_Rootnode + 13) == 0)
        {
            do
            {
                EraseTree(self, *(std.di**)((nint)node + 8));
                node = *(std.di**)node;
                aah((std.ao*)((nint)_Rootnode + 16), true, 0U);
                delete(_Rootnode);
                _Rootnode = node;
            }
            while (*(sbyte*)((nint)node + 13) == 0);
        }
    }

    internal unsafe static std.dn* ConstructListIterator(std.dn *self, std.di *_Pnode, std.dk *_Plist)
    {
        *(std.di**)self = _Pnode;
        return self;
    }

    /// <summary>
    /// Repositions the buffer's read or write pointer. Bit 1 of which selects the read side and bit
    /// 2 the write side. way 0 counts from the area's begin, 1 from the current pointer, and 2 from
    /// the high-water mark at +56. A failure stores -1 in the 8-byte offset and zeroes the fields
    /// at +8 and +16.
    /// </summary>
    internal unsafe static std.bn* SeekOffset(boost.io.bt *self, std.bn *result, long off, int way, int which)
    {
        // Before computing anything, the high-water mark at +56 is raised to the write pointer if
        // writing has gone past it, so that way 2 and the bounds check see all written data.
        if (GetWritePointer((std.bm*)self) != null && *(sbyte**)((nint)self + 56) < GetWritePointer((std.bm*)self))
        {
            *(sbyte**)((nint)self + 56) = GetWritePointer((std.bm*)self);
        }
        if ((which & 1) != 0 && GetReadPointer((std.bm*)self) != null)
        {
            // Every case is turned into an offset relative to the current read pointer. With read
            // begin B, pointer B+10, off 5 and way 0, off becomes 5 + (B - (B+10)) = -5.
            if (way == 2)
            {
                off += *(sbyte**)((nint)self + 56) - GetReadPointer((std.bm*)self);
            }
            else if (way == 0)
            {
                off += GetReadBegin((std.bm*)self) - GetReadPointer((std.bm*)self);
            }
            else if (way != 1 || (which & 2) != 0)
            {
                *(long*)result = -1L;
                *(long*)((nint)result + 8) = 0L;
                *(int*)((nint)result + 16) = 0;
                return result;
            }
            uint offset = (uint)off;
            sbyte* target = GetReadPointer((std.bm*)self) + (int)offset;
            // The target must lie between the read begin and the high-water mark, both ends
            // included. In the example, B+5 passes, so the read pointer moves by -5, and the
            // adjusted off of -5 is what ends up in the result.
            if (GetReadBegin((std.bm*)self) <= target && GetReadPointer((std.bm*)self) + (int)offset <= *(sbyte**)((nint)self + 56))
            {
                AdvanceReadPointer((std.bm*)self, (int)off);
                // When both sides were requested, the write pointer is moved by the gap between it
                // and the new read pointer, so both end up at the same position.
                if ((which & 2) != 0 && GetWritePointer((std.bm*)self) != null)
                {
                    AdvanceWritePointer((std.bm*)self, (int)(GetReadPointer((std.bm*)self) - GetWritePointer((std.bm*)self)));
                }
            }
            else
            {
                off = -1L;
            }
        }
        else if ((which & 2) != 0 && GetWritePointer((std.bm*)self) != null)
        {
            // The write side accepts only ways 0 and 2; way 1 and any other value fail. The bounds
            // check uses the write begin and the same high-water mark.
            if (way == 2)
            {
                off += *(sbyte**)((nint)self + 56) - GetWritePointer((std.bm*)self);
            }
            else if (way == 0)
            {
                off += GetWriteBegin((std.bm*)self) - GetWritePointer((std.bm*)self);
            }
            else
            {
                *(long*)result = -1L;
                *(long*)((nint)result + 8) = 0L;
                *(int*)((nint)result + 16) = 0;
                return result;
            }
            uint offset = (uint)off;
            sbyte* target = GetWritePointer((std.bm*)self) + (int)offset;
            if (GetWriteBegin((std.bm*)self) <= target && GetWritePointer((std.bm*)self) + (int)offset <= *(sbyte**)((nint)self + 56))
            {
                AdvanceWritePointer((std.bm*)self, (int)off);
            }
            else
            {
                off = -1L;
            }
        }
        else
        {
            off = -1L;
        }
        *(long*)result = off;
        *(long*)((nint)result + 8) = 0L;
        *(int*)((nint)result + 16) = 0;
        return result;
    }

    /// <summary>
    /// Returns the next unread byte without consuming it, or -1 when there is nothing to read.
    /// </summary>
    internal unsafe static int Underflow(boost.io.bt *self)
    {
        if (GetReadPointer((std.bm*)self) == null)
        {
            return -1;
        }
        if (GetReadPointer((std.bm*)self) < GetReadEnd((std.bm*)self))
        {
            // The (byte) cast makes the result 0 to 255, so a stored 0xFF byte comes back as 255
            // and not as the -1 end marker.
            return (int)((byte)(*GetReadPointer((std.bm*)self)));
        }
        // When the read area is used up, bit 1 of the mode word at +64 is set, and data was
        // written beyond the read pointer, the read area is stretched to the high-water mark. With
        // read end B+4 and writing reached B+9, the new end is B+9 and the byte at B+4 is
        // returned.
        if ((*(int*)((nint)self + 64) & 1) != 0 && GetWritePointer((std.bm*)self) != null && (GetReadPointer((std.bm*)self) < GetWritePointer((std.bm*)self) || GetReadPointer((std.bm*)self) < *(sbyte**)((nint)self + 56)))
        {
            if (*(sbyte**)((nint)self + 56) < GetWritePointer((std.bm*)self))
            {
                *(sbyte**)((nint)self + 56) = GetWritePointer((std.bm*)self);
            }
            SetReadArea((std.bm*)self, GetReadBegin((std.bm*)self), GetReadPointer((std.bm*)self), *(sbyte**)((nint)self + 56));
            return (int)((byte)(*GetReadPointer((std.bm*)self)));
        }
        return -1;
    }

    /// <summary>
    /// Steps the read pointer back one byte to accept meta. Returns -1 if there is no read area or
    /// the pointer is already at the start.
    /// </summary>
    internal unsafe static int PutBackFail(boost.io.bt *self, int meta)
    {
        if (GetReadPointer((std.bm*)self) != null && GetReadBegin((std.bm*)self) < GetReadPointer((std.bm*)self))
        {
            // If bit 2 of the mode word at +64 is clear, a meta other than -1 is accepted only
            // when it equals the byte just before the pointer. Otherwise -1 is returned and
            // nothing moves.
            if ((*(int*)((nint)self + 64) & 2) == 0 && -1 != meta && *(GetReadPointer((std.bm*)self) - 1) != (sbyte)meta)
            {
                return -1;
            }
            AdvanceReadPointer((std.bm*)self, -1);
            // After the step back, a meta other than -1 is written over that byte. The return
            // value is meta itself, or 0 when meta was -1. For a previous byte 97 and meta 97, the
            // result is 97.
            if (-1 != meta)
            {
                *GetReadPointer((std.bm*)self) = (sbyte)meta;
            }
            if (meta != -1)
            {
                return meta;
            }
            return 0;
        }
        return -1;
    }

    internal unsafe static void ReleaseBuffer(boost.io.bt *self)
    {
        // The byte at +60 marks that this buffer owns its block. Only then is the block that
        // starts at the read begin freed.
        if (*(sbyte*)((nint)self + 60) != 0)
        {
            if (GetWritePointer((std.bm*)self) != null)
            {
                GetWriteEnd((std.bm*)self);
            }
            else
            {
                GetReadEnd((std.bm*)self);
            }
            GetReadBegin((std.bm*)self);
            delete(GetReadBegin((std.bm*)self));
        }
        *(sbyte*)((nint)self + 60) = 0;
        // The flag, both areas and the high-water mark are cleared whether or not anything was
        // freed, so afterwards the buffer looks empty to SeekOffset and Underflow.
        SetReadArea((std.bm*)self, null, null, null);
        SetWriteArea((std.bm*)self, null, null);
        *(int*)((nint)self + 56) = 0;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool StringLess(std.ao *_Left, std.ao *_Right)
    {
        // Uses the same inline-or-heap choice as CompareString and returns true only when yp
        // reports a negative result.
        uint count = (uint)(*(int*)((nint)_Right + 16));
        sbyte* data;
        if ((uint)(*(int*)((nint)_Right + 20)) >= 16U)
        {
            data = *(sbyte**)_Right;
        }
        else
        {
            data = (sbyte*)_Right;
        }
        return yp(_Left, 0U, (uint)(*(int*)((nint)_Left + 16)), data, count) < 0;
    }

    /// <summary>
    /// Allocates room for _Count 40-byte nodes. A count of 0 returns null without throwing.
    /// </summary>
    internal unsafe static std.di* AllocateNodes(uint _Count, std.di *hint)
    {
        void* memory = null;
        if (_Count != 0U)
        {
            // 107374182 is the largest count whose product with 40 fits in 32 bits (107374182 × 40
            // = 4294967280). A larger count leaves memory null and leads to ThrowBadAlloc.
            if (_Count <= 107374182U)
            {
                memory = @new(_Count * 40U);
            }
            if (memory == null)
            {
                ThrowBadAlloc();
                return null;
            }
        }
        return (std.di*)memory;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool OptionalIsInitialized(boost.optional_detail.cp *self)
    {
        // The first byte is the optional's "holds a value" flag.
        return *(byte*)self != 0;
    }

    internal unsafe static std.ao* UninitializedCopyStrings(std.ao *_First, std.ao *_Last, std.ao *_Dest, std.co *_Al)
    {
        std._Nonscalar_ptr_iterator_tag tag = new std._Nonscalar_ptr_iterator_tag();
        return afs(_First, _Last, _Dest, _Al, tag);
    }

    internal unsafe static boost.io.detail.dg* AllocateFormatItems(uint _Count, boost.io.detail.dg *hint)
    {
        void* memory = null;
        if (_Count != 0U)
        {
            // 38347922 × 112 = 4294967264 is the largest multiple of the 112-byte item size that
            // fits in 32 bits. A larger count skips @new and reaches ThrowBadAlloc.
            if (_Count <= 38347922U)
            {
                memory = @new(_Count * 112U);
            }
            if (memory == null)
            {
                ThrowBadAlloc();
                return null;
            }
        }
        return (boost.io.detail.dg*)memory;
    }

    /// <summary>
    /// Constructs a string copy in place at _Ptr using the same sequence as the copy constructor. A
    /// null _Ptr is skipped without error.
    /// </summary>
    internal unsafe static void ConstructStringValue(std.cn *self, std.ao *_Ptr, std.ao *_Val)
    {
        try
        {
            if (_Ptr != null)
            {
                *(int*)((nint)_Ptr + 16) = 0;
                *(int*)((nint)_Ptr + 20) = 0;
                aah(_Ptr, false, 0U);
                aag(_Ptr, _Val, 0U, uint.MaxValue);
            }
        }
        catch
        {
            delete(_Ptr, _Ptr);
            throw;
        }
    }

    internal unsafe static void ConstructStringArgument(std.cn *self, std.ao *_Ptr, std.ao *_V0)
    {
        try
        {
            if (_Ptr != null)
            {
                *(int*)((nint)_Ptr + 16) = 0;
                *(int*)((nint)_Ptr + 20) = 0;
                aah(_Ptr, false, 0U);
                aag(_Ptr, _V0, 0U, uint.MaxValue);
            }
        }
        catch
        {
            delete(_Ptr, _Ptr);
            throw;
        }
    }

    internal unsafe static void ResetFormatSpecLocale(boost.io.detail.dv *self)
    {
        boost.bq* optionalLocale = (boost.bq*)((nint)self + 32);
        // The optional locale sits at +32 in the format spec. It is reset exactly as
        // ResetOptionalLocale does.
        if (*(sbyte*)optionalLocale != 0)
        {
            std.locale* locale = (std.locale*)((nint)optionalLocale + 4);
            vk(locale);
            *(sbyte*)optionalLocale = 0;
        }
    }

    /// <summary>
    /// Copies the scalar fields in layout order: two 8-byte values, a 1-byte value and three ints
    /// up to +28. The optional locale at +32 is then handed to ael.
    /// </summary>
    [SpecialName]
    internal unsafe static boost.io.detail.dv* AssignFormatSpec(boost.io.detail.dv *self, boost.io.detail.dv *other)
    {
        *(long*)self = *(long*)other;
        *(long*)((nint)self + 8) = *(long*)((nint)other + 8);
        *(sbyte*)((nint)self + 16) = *(sbyte*)((nint)other + 16);
        *(int*)((nint)self + 20) = *(int*)((nint)other + 20);
        *(int*)((nint)self + 24) = *(int*)((nint)other + 24);
        *(int*)((nint)self + 28) = *(int*)((nint)other + 28);
        boost.bq* optionalLocale = (boost.bq*)((nint)self + 32);
        ael((boost.optional_detail.cp*)optionalLocale, (boost.optional_detail.cp*)((nint)other + 32));
        return self;
    }

    internal unsafe static void ConstructListString(std.dm *self, std.ao *_Ptr, std.ao *_V0)
    {
        try
        {
            if (_Ptr != null)
            {
                *(int*)((nint)_Ptr + 16) = 0;
                *(int*)((nint)_Ptr + 20) = 0;
                aah(_Ptr, false, 0U);
                aag(_Ptr, _V0, 0U, uint.MaxValue);
            }
        }
        catch
        {
            delete(_Ptr, _Ptr);
            throw;
        }
    }

    /// <summary>
    /// Hands work to another thread through three event handles stored at +16, +20 and +24.
    /// </summary>
    internal unsafe static void SignalWorkerAndWait(ImpersonatedWorker *self)
    {
        // A zero timeout makes this a poll. If the event at +16 is already signaled, the call
        // throws before signaling anything.
        if (WaitForSingleObject(*(void**)((nint)self + 16), 0U) == 0U)
        {
            throw new Exception("Error in archiver");
        }
        // Signals the event at +24, waits up to 30000 ms (30 s) on the event at +20, then resets
        // +20 by hand. The wait result is not checked, so the call also returns after a timeout.
        SetEvent(*(void**)((nint)self + 24));
        WaitForSingleObject(*(void**)((nint)self + 20), 30000U);
        ResetEvent(*(void**)((nint)self + 20));
    }

    [SecuritySafeCritical]
    [DebuggerStepThrough]
    internal unsafe static fr* AllocCallbackHandle(fr *self)
    {
        // The handle starts with a null target. SetCallback fills it later, and FreeCallbackHandle
        // must release it.
        IntPtr pointer = (IntPtr)GCHandle.Alloc(null);
        *(void**)self = pointer.ToPointer();
        return self;
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal unsafe static void FreeCallbackHandle(fr *self)
    {
        IntPtr pointer = new IntPtr(*(int*)self);
        GCHandle handle = (GCHandle)pointer;
        handle.Free();
        *(int*)self = 0;
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal unsafe static fr* SetCallback(fr *self, UserThreadCallbackDelegate t)
    {
        IntPtr pointer = new IntPtr(*(int*)self);
        GCHandle handle = (GCHandle)pointer;
        handle.Target = t;
        return self;
    }

    [SecuritySafeCritical]
    internal unsafe static UserThreadCallbackDelegate GetCallback(fr *self)
    {
        IntPtr pointer = new IntPtr(*(int*)self);
        GCHandle handle = (GCHandle)pointer;
        return (UserThreadCallbackDelegate)handle.Target;
    }

    internal unsafe static void DeleteStreamArchiverImpl(StreamArchiver *self)
    {
        // The StreamArchiver's first word owns the impl. Its reader handle at +4 is freed before
        // the memory, and a null impl skips both.
        StreamArchiverImpl* impl = *(StreamArchiverImpl**)self;
        if (impl != null)
        {
            FreeReaderHandle((ft*)((nint)impl + 4));
            delete(impl);
        }
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal unsafe static bool NextStreamEntry(StreamArchiver *self, StreamArchiver.Entry *entry)
    {
        return aie(*(StreamArchiverImpl**)self, entry);
    }

    internal unsafe static uint ReadStream(StreamArchiver *self, void *buf, uint sz)
    {
        StreamArchiverImpl* impl = *(StreamArchiverImpl**)self;
        IntPtr buffer = (IntPtr)buf;
        // Reads up to sz bytes straight into the native buffer through the ZipStreamReader held at
        // impl+4, and returns the count that Read reports.
        return GetReader((ft*)((nint)impl + 4)).Read(buffer, sz);
    }

    [SecuritySafeCritical]
    [DebuggerStepThrough]
    internal unsafe static ft* AllocReaderHandle(ft *self)
    {
        IntPtr pointer = (IntPtr)GCHandle.Alloc(null);
        *(void**)self = pointer.ToPointer();
        return self;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal unsafe static void FreeReaderHandle(ft *self)
    {
        IntPtr pointer = new IntPtr(*(int*)self);
        GCHandle handle = (GCHandle)pointer;
        handle.Free();
        *(int*)self = 0;
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal unsafe static ft* SetReader(ft *self, psacontentfile.ZipStreamReader t)
    {
        IntPtr pointer = new IntPtr(*(int*)self);
        GCHandle handle = (GCHandle)pointer;
        handle.Target = t;
        return self;
    }

    [SecuritySafeCritical]
    internal unsafe static psacontentfile.ZipStreamReader GetReader(ft *self)
    {
        IntPtr pointer = new IntPtr(*(int*)self);
        GCHandle handle = (GCHandle)pointer;
        return (psacontentfile.ZipStreamReader)handle.Target;
    }

    internal unsafe static string AnsiStringToManaged(std.ao *ansiStr)
    {
        sbyte* data;
        // Marshal.PtrToStringAnsi stops at the first zero byte, so a string holding an embedded
        // zero is cut short at that point.
        if ((uint)(*(int*)((nint)ansiStr + 20)) >= 16U)
        {
            data = *(sbyte**)ansiStr;
        }
        else
        {
            data = (sbyte*)ansiStr;
        }
        IntPtr pointer = (IntPtr)((void*)data);
        return Marshal.PtrToStringAnsi(pointer);
    }

    /// <summary>
    /// Wide version of the C-string constructor. The length is counted in chars, so L"ab" gives 2,
    /// and the text is stored with abp.
    /// </summary>
    internal unsafe static std.aq* ConstructWideString(std.aq *self, char *_Ptr)
    {
        *(int*)((nint)self + 16) = 0;
        *(int*)((nint)self + 20) = 0;
        aai(self, false, 0U);
        uint length;
        if (*_Ptr != 0)
        {
            char* end = _Ptr;
            do
            {
                end += 1;
            }
            while (*end != 0);
            length = (uint)(end - _Ptr);
        }
        else
        {
            length = 0U;
        }
        abp(self, _Ptr, length);
        return self;
    }

    /// <summary>
    /// Adjusts the flag word at +104 against the stream flag word at +76 of a format item.
    /// </summary>
    internal unsafe static void NormalizeFormatFlags(boost.io.detail.dg *self)
    {
        uint flags = (uint)(*(int*)((nint)self + 104));
        // When bit 1 is set: if stream flag 64 is also set, bit 1 is cleared. Otherwise bit 2 is
        // cleared, the fill byte at +72 becomes 48, and the stream flags lose 64 and 128 and gain
        // 256. For stream flags 640 the result is (640 & -193) | 256 = 768.
        if ((flags & 1U) != 0U)
        {
            int streamFlags = *(int*)((nint)self + 76);
            if ((streamFlags & 64) != 0)
            {
                *(int*)((nint)self + 104) = (int)flags & -2;
            }
            else
            {
                *(int*)((nint)self + 104) = (int)flags & -3;
                *(sbyte*)((nint)self + 72) = 48;
                *(int*)((nint)self + 76) = ((streamFlags & -193) | 256);
            }
        }
        uint updatedFlags = (uint)(*(int*)((nint)self + 104));
        // Bit 2 is then cleared whenever stream flag 32 is set, using the flags as already updated
        // above.
        if ((updatedFlags & 2U) != 0U && (*(int*)((nint)self + 76) & 32) != 0)
        {
            *(int*)((nint)self + 104) = (int)updatedFlags & -3;
        }
    }

    /// <summary>
    /// A bit iterator is a 32-bit word pointer plus a bit index from 0 to 31. Begin is the first
    /// storage word at bit 0.
    /// </summary>
    internal unsafe static std.fv* BitVectorBegin(std.br *self, std.fv *result)
    {
        *(int*)result = *(int*)self;
        *(int*)((nint)result + 4) = 0;
        return result;
    }

    internal unsafe static std.fv* BitVectorEnd(std.br *self, std.fv *result)
    {
        *(int*)result = *(int*)self;
        *(int*)((nint)result + 4) = 0;
        // End is begin advanced by the bit count stored at +12. An empty vector returns begin
        // unchanged.
        uint size = (uint)(*(int*)((nint)self + 12));
        if (size > 0U)
        {
            AdvanceBitIterator((std.fu*)result, (int)size);
        }
        return result;
    }

    /// <summary>
    /// Moves a bit iterator by _Off bits and keeps the bit index between 0 and 31.
    /// </summary>
    internal unsafe static std.fu* AdvanceBitIterator(std.fu *self, int _Off)
    {
        int position;
        if (_Off < 0)
        {
            uint bit = (uint)(*(int*)((nint)self + 4));
            // Backward steps that cross a word boundary take this branch. From bit 3, an offset of
            // -5 gives position -2, the word pointer moves back 4 bytes, and the bit becomes -2 &
            // 31 = 30.
            if (bit < (uint)(-_Off))
            {
                position = _Off + (int)bit;
                *(int*)self = *(int*)self + (-4 - (int)(((uint)(-1 - position) >> 5) << 2));
                *(int*)((nint)self + 4) = position & 31;
                return self;
            }
        }
        // Forward steps, and backward steps that stay inside the current word. From bit 30, an
        // offset of 5 gives position 35, the pointer moves forward (35 >> 5) × 4 = 4 bytes, and
        // the bit becomes 3.
        position = _Off + *(int*)((nint)self + 4);
        *(int*)self = *(int*)self + (int)(((uint)position >> 5) << 2);
        *(int*)((nint)self + 4) = position & 31;
        return self;
    }

    internal unsafe static int BitIteratorDistance(std.fu *self, std.fu *_Right)
    {
        // The subtraction happens before the shift, so this is the word difference × 32 plus the
        // bit difference. Self at word W+4, bit 3, and _Right at word W, bit 30, give 32 - 30 + 3
        // = 5.
        return (*(int*)self - *(int*)_Right >> 2) * 32 - *(int*)((nint)_Right + 4) + *(int*)((nint)self + 4);
    }

    internal unsafe static void ClearDf(std.df *self)
    {
        // Empties the container by setting end to begin. The storage stays allocated.
        OrphanAll((std._Container_base0*)self);
        *(int*)((nint)self + 4) = *(int*)self;
    }

    internal unsafe static std.fz* ConstructBitIterator(std.fz *self, uint *_Ptr, uint _Off, std._Container_base0 *_Mypvbool)
    {
        *(uint**)self = _Ptr;
        *(int*)((nint)self + 4) = (int)_Off;
        return self;
    }

    /// <summary>
    /// Returns a format item to its defaults: -1 at +0, long.MaxValue at +96 and 0 at +104. Both
    /// strings at +4 and +28 are passed to aiy with 0, and the spec at +56 gets 0 at +56, 6 at +64,
    /// the given fill byte at +72, 513 at +76, and 0 at +80 and +84.
    /// </summary>
    internal unsafe static void ResetFormatItem(boost.io.detail.dg *self, sbyte fill)
    {
        *(int*)self = -1;
        *(long*)((nint)self + 96) = long.MaxValue;
        *(int*)((nint)self + 104) = 0;
        aiy((std.ao*)((nint)self + 4), 0U);
        aiy((std.ao*)((nint)self + 28), 0U);
        *(long*)((nint)self + 56) = 0L;
        *(long*)((nint)self + 56 + 8) = 6L;
        *(sbyte*)((nint)self + 56 + 16) = fill;
        *(int*)((nint)self + 56 + 20) = 513;
        *(int*)((nint)self + 56 + 28) = 0;
        *(int*)((nint)self + 56 + 24) = 0;
    }

    /// <summary>
    /// Writes *_Val into _Count consecutive words and returns the position just after the last one
    /// written. A count of 0 returns _Dest unchanged.
    /// </summary>
    internal unsafe static uint* FillUInt(uint *_Dest, uint _Count, uint *_Val)
    {
        if (_Count > 0U)
        {
            do
            {
                *(int*)_Dest = *(int*)_Val;
                _Count -= 1U;
                _Dest += 1;
            }
            while (_Count > 0U);
        }
        return _Dest;
    }

    /// <summary>
    /// Copies field by field: the int at +0, both strings through AssignString (which handles
    /// self-assignment), the spec at +56 through CopyFormatSpec, then the long at +96 and the int
    /// at +104.
    /// </summary>
    internal unsafe static boost.io.detail.dg* AssignFormatItem(boost.io.detail.dg *self, boost.io.detail.dg *other)
    {
        *(int*)self = *(int*)other;
        AssignString((std.ao*)((nint)self + 4), (std.ao*)((nint)other + 4));
        AssignString((std.ao*)((nint)self + 28), (std.ao*)((nint)other + 28));
        boost.io.detail.dv* spec = (boost.io.detail.dv*)((nint)self + 56);
        boost.io.detail.dv* otherSpec = (boost.io.detail.dv*)((nint)other + 56);
        CopyFormatSpec(spec, otherSpec);
        *(long*)((nint)self + 96) = *(long*)((nint)other + 96);
        *(int*)((nint)self + 104) = *(int*)((nint)other + 104);
        return self;
    }

    /// <summary>
    /// Same scalar copy as AssignFormatSpec, but the optional locale at +32 goes through akp
    /// instead of ael.
    /// </summary>
    internal unsafe static boost.io.detail.dv* CopyFormatSpec(boost.io.detail.dv *self, boost.io.detail.dv *other)
    {
        *(long*)self = *(long*)other;
        *(long*)((nint)self + 8) = *(long*)((nint)other + 8);
        *(sbyte*)((nint)self + 16) = *(sbyte*)((nint)other + 16);
        *(int*)((nint)self + 20) = *(int*)((nint)other + 20);
        *(int*)((nint)self + 24) = *(int*)((nint)other + 24);
        *(int*)((nint)self + 28) = *(int*)((nint)other + 28);
        boost.optional_detail.cp* optionalLocale = (boost.optional_detail.cp*)((nint)self + 32);
        akp(optionalLocale, (boost.optional_detail.cp*)((nint)other + 32));
        return self;
    }

    internal unsafe static std.fv* CopyBitRange(std.fv *self, std.fv _First, std.fv _Last, std.fv _Dest)
    {
        std._Nonscalar_ptr_iterator_tag tag = new std._Nonscalar_ptr_iterator_tag();
        akr(self, _First, _Last, _Dest, tag);
        return self;
    }

    internal unsafe static uint* CopyUInts(uint *_First, uint *_Last, uint *_Dest, std.dl *allocator, uint *valueTag, std._Scalar_ptr_iterator_tag iteratorTag)
    {
        // The pointer difference is rounded down to whole 4-byte elements. Three elements give 12
        // bytes, and the returned pointer is _Dest + 3. memmove allows the source and destination
        // to overlap.
        uint byteCount = (uint)((((nint)_Last - (nint)_First) >> 2) * 4);
        return (uint*)((byte*)memmove(_Dest, _First, byteCount) + byteCount);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool IsSafeToInitialize()
    {
        // Returns true when __native_dllmain_reason is uint.MaxValue or any value other than 0 and
        // 1.
        if (__native_dllmain_reason == uint.MaxValue)
        {
            return true;
        }
        return __native_dllmain_reason != 1U && __native_dllmain_reason != 0U;
    }

    internal static void ThrowNestedModuleLoadException(Exception innerException, Exception nestedException)
    {
        throw new ModuleLoadExceptionHandlerException("A nested exception occurred after the primary exception that caused the C++ module to fail to load.\n", innerException, nestedException);
    }

    internal static void ThrowModuleLoadException(string errorMessage)
    {
        throw new ModuleLoadException(errorMessage);
    }

    internal static void ThrowModuleLoadException(string errorMessage, Exception innerException)
    {
        throw new ModuleLoadException(errorMessage, innerException);
    }

    internal static void RegisterModuleUninitializer(EventHandler handler)
    {
        ModuleUninitializer._ModuleUninitializer.AddHandler(handler);
    }

    /// <summary>
    /// Builds a System.Guid from the native struct in its field order: a 4-byte value, two 2-byte
    /// values, then the eight bytes at +8 to +15.
    /// </summary>
    [SecuritySafeCritical]
    internal unsafe static Guid ToManagedGuid(_GUID *guid)
    {
        Guid result = new Guid((uint)(*(int*)guid), *(ushort*)((nint)guid + 4), *(ushort*)((nint)guid + 6), *(byte*)((nint)guid + 8), *(byte*)((nint)guid + 9), *(byte*)((nint)guid + 10), *(byte*)((nint)guid + 11), *(byte*)((nint)guid + 12), *(byte*)((nint)guid + 13), *(byte*)((nint)guid + 14), *(byte*)((nint)guid + 15));
        return result;
    }

    [SecuritySafeCritical]
    internal unsafe static int KeepAliveCallback(void *cookie)
    {
        // Always returns 0 and has no other effect on the caller.
        GC.KeepAlive(int.MaxValue);
        return 0;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    [SecuritySafeCritical]
    internal static bool NeedsInitialization()
    {
        // True when ale() holds and uo is false, or when alf() holds, uq is false and the native
        // startup state is still uninitialized.
        return (ale() && !uo) || (alf() && !uq && __native_startup_state == __enative_startup_state.__uninitialized);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool IsProcessInitialized()
    {
        return up;
    }

    internal static void ResetAppDomainInitialized()
    {
        appDomainInitialized = 0;
    }

    internal static void ResetDomainUnloading()
    {
        domainUnloading = 0;
    }

    internal static void ResetModuleFlag()
    {
        moduleFlag = false;
    }

    internal static void ResetProgressStateC()
    {
        progressStateC = default(g.Progress.State);
    }

    internal static void ResetProgressStateB()
    {
        progressStateB = default(g.Progress.State);
    }

    internal static void ResetProgressStateD()
    {
        progressStateD = default(g.Progress.State);
    }

    internal static void ResetProgressStateA()
    {
        progressStateA = default(g.Progress.State);
    }

    [SecurityCritical]
    internal unsafe static void InitializeDefaultDomain(LanguageSupport *self)
    {
        // Each initialization step stores its failure text in the LanguageSupport string handle
        // before it runs. If the step throws, InitializeLanguageSupport's catch builds the
        // ModuleLoadException from that text, so the message names the step that failed.
        SetStringHandle((cv*)self, "The C++ module failed to load while attempting to initialize the default appdomain.\n");
        ali();
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal unsafe static void InitializeUninitializer(LanguageSupport *self)
    {
        SetStringHandle((cv*)self, "The C++ module failed to load during registration for the unload events.\n");
        // Registers DomainUnload as this module's unload handler with ModuleUninitializer.
        RegisterModuleUninitializer(new EventHandler(DomainUnload));
    }

    [SecurityCritical]
    internal static void RunAppExitCallbacks()
    {
        _app_exit_callback();
    }

    /// <summary>
    /// Runs _exit_callback and clears uo. Only if uu is set does it run _cexit, reset the native
    /// startup state to uninitialized and clear uu. uq is cleared in every case, and the method
    /// always returns 0.
    /// </summary>
    [SecurityCritical]
    internal unsafe static int UninitializeDefaultDomain(void *cookie)
    {
        _exit_callback();
        uo = false;
        if (uu)
        {
            _cexit();
            __native_startup_state = __enative_startup_state.__uninitialized;
            uu = false;
        }
        uq = false;
        return 0;
    }

    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    [PrePrepareMethod]
    [SecurityCritical]
    internal static void DomainUnload(object source, EventArgs arguments)
    {
        // Acts only for an initialized domain, and Interlocked.Exchange lets only the first
        // notification through. The exit callbacks always run, but alz runs only for the caller
        // that brings ur to 0. With ur at 2, the first unload leaves 1 and the second reaches 0
        // and calls alz.
        if (appDomainInitialized != 0 && Interlocked.Exchange(ref domainUnloading, 1) == 0)
        {
            bool lastRef = Interlocked.Decrement(ref ur) == 0;
            RunAppExitCallbacks();
            if (lastRef)
            {
                alz();
            }
        }
    }

    /// <summary>
    /// Undoes the ur increment after a failed load, in the same order as DomainUnload but without
    /// its guards. A failure during cleanup is rethrown as a nested load exception that carries
    /// both the original and the new exception.
    /// </summary>
    [DebuggerStepThrough]
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    [SecurityCritical]
    internal unsafe static void Cleanup(LanguageSupport *self, Exception innerException)
    {
        try
        {
            bool lastRef = Interlocked.Decrement(ref ur) == 0;
            RunAppExitCallbacks();
            if (lastRef)
            {
                alz();
            }
        }
        catch (Exception nestedCLSException)
        {
            ThrowNestedModuleLoadException(innerException, nestedCLSException);
        }
        catch
        {
            ThrowNestedModuleLoadException(innerException, null);
        }
    }

    [SecurityCritical]
    internal unsafe static LanguageSupport* ConstructLanguageSupport(LanguageSupport *self)
    {
        // Creates the GCHandle with a null target. The Initialize* steps then fill it with their
        // failure messages, and DestroyLanguageSupport frees it.
        AllocStringHandle((cv*)self);
        return self;
    }

    [SecurityCritical]
    internal unsafe static void DestroyLanguageSupport(LanguageSupport *self)
    {
        FreeStringHandle((cv*)self);
    }

    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    [DebuggerStepThrough]
    [SecurityCritical]
    internal unsafe static void InitializeLanguageSupport(LanguageSupport *self)
    {
        bool lastRef = false;
        RuntimeHelpers.PrepareConstrainedRegions();
        try
        {
            SetStringHandle((cv*)self, "The C++ module failed to load.\n");
            RuntimeHelpers.PrepareConstrainedRegions();
            // The increment and lastRef = true sit in the finally of a constrained region so that
            // they cannot be split by an asynchronous abort. Cleanup therefore runs exactly when
            // ur was actually raised.
            try
            {
            }
            finally
            {
                Interlocked.Increment(ref ur);
                lastRef = true;
            }
            alw(self);
        }
        catch (Exception innerException)
        {
            // The count is rolled back before the load exception is thrown. The message is
            // whatever text the last step stored in the handle.
            if (lastRef)
            {
                Cleanup(self, innerException);
            }
            ThrowModuleLoadException(GetString((cv*)self), innerException);
        }
        catch
        {
            if (lastRef)
            {
                Cleanup(self, null);
            }
            ThrowModuleLoadException(GetString((cv*)self), null);
        }
    }

    [SecuritySafeCritical]
    [DebuggerStepThrough]
    internal unsafe static cv* AllocStringHandle(cv *self)
    {
        IntPtr pointer = (IntPtr)GCHandle.Alloc(null);
        *(void**)self = pointer.ToPointer();
        return self;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal unsafe static ValueType GetLockHandle()
    {
        // Returns the GCHandle built from lockHandle as a boxed value, or null when lockHandle is
        // null.
        if (lockHandle != null)
        {
            IntPtr value = new IntPtr(lockHandle);
            return (ValueType)GCHandle.FromIntPtr(value);
        }
        return null;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal unsafe static void SetLockObject(object value)
    {
        lockHandle = null;
        amj(value);
    }

    [DebuggerStepThrough]
    [SecuritySafeCritical]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool IsLockInitialized()
    {
        return amk() != null;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal static void AddLockRef()
    {
        // The first reference, or the first one after aml, creates a new lock object and restarts
        // the count, so two InitializeLock calls leave the count at 2.
        if (!IsLockInitialized())
        {
            SetLockObject(new object());
            lockRefCount = 0;
        }
        lockRefCount++;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal static void RemoveLockRef()
    {
        lockRefCount--;
        // When the last reference is released, aml is called. A later AddLockRef then creates a
        // fresh lock object.
        if (lockRefCount == 0)
        {
            aml();
        }
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal static void EnterLock()
    {
        Monitor.Enter(amk());
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal static void ExitLock()
    {
        Monitor.Exit(amk());
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool TryEnterLock()
    {
        bool result = false;
        // Returns false without blocking when no lock object exists. Otherwise it blocks in
        // Monitor.Enter until the lock is acquired.
        if (IsLockInitialized())
        {
            EnterLock();
            result = true;
        }
        return result;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool TryExitLock()
    {
        bool result = false;
        if (IsLockInitialized())
        {
            ExitLock();
            result = true;
        }
        return result;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool InitializeLock()
    {
        AddLockRef();
        bool result = IsLockInitialized();
        return result;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal static void ReleaseLock()
    {
        RemoveLockRef();
    }

    /// <summary>
    /// Appends func to an encoded exit list under the shared lock. Returns 0 on success and -1 for
    /// a null func, a missing lock object, or a failure to grow the list.
    /// </summary>
    [SecurityCritical]
    internal unsafe static int _atexit_helper(delegate*<void> func, uint* __pexit_list_size, delegate*<void>** __ponexitend_e, delegate*<void>** __ponexitbegin_e)
    {
        bool flag = true;
        delegate*<void> registered = null;
        if (func == null)
        {
            return -1;
        }
        if (TryEnterLock() == flag)
        {
            try
            {
                try
                {
                    delegate*<void>* begin = (delegate*<void>*)DecodePointer(*__ponexitbegin_e);
                    delegate*<void>* end = (delegate*<void>*)DecodePointer(*__ponexitend_e);
                    // The stored pointers are decoded first. usedBytes / 4 is the number of
                    // entries already registered.
                    int usedBytes = (int)((nint)end - (nint)begin);
                    // The list is full when the used entries reach the capacity. With capacity 32,
                    // 32 used entries give 31 < 32 and the list grows; 31 used entries do not.
                    if (*__pexit_list_size - 1U < ((uint)usedBytes >> 2))
                    {
                        try
                        {
                            // The byte size grows by itself, or by at most 2048 bytes. For 32
                            // entries, 128 bytes become 256 and the capacity becomes 64. For 1024
                            // entries, 4096 bytes become 6144 and the capacity becomes 1536.
                            uint byteSize = *__pexit_list_size * 4U;
                            uint increment;
                            if (byteSize < 2048U)
                            {
                                increment = byteSize;
                            }
                            else
                            {
                                increment = 2048U;
                            }
                            IntPtr grown = Marshal.ReAllocHGlobal(new IntPtr(begin), new IntPtr((int)(byteSize + increment)));
                            end = (delegate*<void>*)((nint)grown.ToPointer() + usedBytes);
                            begin = (delegate*<void>*)grown.ToPointer();
                            uint count = *__pexit_list_size;
                            uint added;
                            if (count > 512U)
                            {
                                added = 512U;
                            }
                            else
                            {
                                added = count;
                            }
                            *__pexit_list_size = count + added;
                        }
                        catch (OutOfMemoryException)
                        {
                            // If the larger block cannot be allocated, the code retries with room
                            // for just 4 more entries. The end pointer is rebuilt from its old
                            // distance to begin, because the block may have moved.
                            IntPtr grown = Marshal.ReAllocHGlobal(new IntPtr(begin), new IntPtr((int)(*__pexit_list_size * 4U + 16U)));
                            end = (delegate*<void>*)((nint)grown.ToPointer() + ((nint)end - (nint)begin));
                            begin = (delegate*<void>*)grown.ToPointer();
                            *__pexit_list_size = *__pexit_list_size + 4;
                        }
                    }
                    *end = func;
                    // The new entry is stored first, and the encoded begin and end are written
                    // back only afterwards. If both reallocations fail, the outer catch leaves
                    // registered null and the call returns -1.
                    end += 1;
                    registered = func;
                    *__ponexitbegin_e = (delegate*<void>*)EncodePointer(begin);
                    *__ponexitend_e = (delegate*<void>*)EncodePointer(end);
                }
                catch (OutOfMemoryException)
                {
                }
            }
            finally
            {
                // The lock is released in finally whether or not the append succeeded.
                TryExitLock();
            }
            if (registered != null)
            {
                return 0;
            }
        }
        return -1;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal unsafe static int _initatexit_m()
    {
        bool flag = true;
        int result = 0;
        // When the lock is available, 128 bytes are allocated, which holds 32 four-byte entries.
        // Begin and end start equal and encoded, and the call returns 1; otherwise it returns 0.
        if (InitializeLock() == flag)
        {
            IntPtr value = Marshal.AllocHGlobal(128);
            uz = (delegate*<void>*)EncodePointer(value.ToPointer());
            va = uz;
            uy = 32U;
            result = 1;
        }
        return result;
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    internal unsafe static int _initatexit_app_domain()
    {
        bool flag = true;
        // Same setup for the per-domain list, but the call returns 1 even when the lock could not
        // be set up.
        if (InitializeLock() == flag)
        {
            IntPtr value = Marshal.AllocHGlobal(128);
            __onexitbegin_app_domain = (delegate*<void>*)EncodePointer(value.ToPointer());
            __onexitend_app_domain = __onexitbegin_app_domain;
            __exit_list_size_app_domain = 32U;
        }
        return 1;
    }

    internal unsafe static void TidyFacets(std._Fac_tidy_reg_t *self)
    {
        // Pops each node off the head of the facet list, calls amv on it and frees it, until vf is
        // null.
        if (vf != null)
        {
            std._Fac_node* node;
            do
            {
                node = vf;
                vf = *(std._Fac_node**)vf;
                amv(node);
                delete(node);
            }
            while (vf != null);
        }
    }

    internal unsafe static void RegisterFacetCleanup()
    {
        delegate*<void> function = &amy;
        _atexit_m(function);
    }

    internal unsafe static void RegisterFacet(std._Facet_base *_This)
    {
        // Each 8-byte node holds the next node at +0 and the facet at +4. New nodes go on the
        // head, so TidyFacets releases facets in reverse order of registration.
        std._Fac_node* node = (std._Fac_node*)@new(8U);
        std._Fac_node* registered;
        try
        {
            if (node != null)
            {
                *(std._Fac_node**)node = vf;
                *(std._Facet_base**)((nint)node + 4) = _This;
                registered = node;
            }
            else
            {
                registered = null;
            }
        }
        catch
        {
            delete(node);
            throw;
        }
        vf = registered;
    }

    [DebuggerStepThrough]
    internal static ModuleHandle GetThisModuleHandle()
    {
        return typeof(ThisModule).Module.ModuleHandle;
    }

    /// <summary>
    /// The pointer value passed in is a 32-bit metadata method token. It is resolved in this
    /// module, and the method's entry address is returned.
    /// </summary>
    [DebuggerStepThrough]
    [SecurityCritical]
    internal unsafe static delegate*<void*> ResolveMethodFunction(delegate*<void*> methodToken)
    {
        ModuleHandle moduleHandle = GetThisModuleHandle();
        RuntimeMethodHandle runtimeMethodHandle = moduleHandle.ResolveMethodHandle((int)(void*)methodToken);
        IntPtr functionPointer = runtimeMethodHandle.GetFunctionPointer();
        return (delegate*<void*>)functionPointer.ToPointer();
    }
}
