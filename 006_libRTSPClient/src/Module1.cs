internal partial class Module1 {
    /// <summary>
    /// Each field marked FixedAddressValueType keeps its storage at one fixed address for the life
    /// of the app domain, so native code can hold a pointer to it. This progress state goes back to
    /// NotStarted through ResetDefaultAppDomainState.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static b.Progress.State defaultAppDomainState;
    /// <summary>
    /// ResetExitPending is the only method here that writes this flag, and it sets it to false.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static bool appExitPending;
    /// <summary>
    /// ResetRegistrationState sets this progress state back to NotStarted. No other method here
    /// writes it.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static b.Progress.State registrationState;
    /// <summary>
    /// ResetUnloadState sets this progress state back to NotStarted. No other method here writes
    /// it.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static b.Progress.State unloadState;
    /// <summary>
    /// OnAppDomainUnload sets this to 1 with Interlocked.Exchange, so only the first caller that
    /// sees 0 runs the exit work. ResetExitSignal sets it back to 0 so that work can run again.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static int exitSignalled;
    /// <summary>
    /// OnAppDomainUnload does nothing while this is 0. ResetUnloadRequested sets it back to 0.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static int unloadRequested;
    /// <summary>
    /// ResetShutdownState sets this progress state back to NotStarted. No other method here writes
    /// it.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static b.Progress.State shutdownState;
    /// <summary>
    /// This is the capacity of the app-domain exit list in entries. _initatexit_app_domain sets it
    /// to 32 when it allocates the list.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static ulong __exit_list_size_app_domain;
    /// <summary>
    /// This is the start of the app-domain exit list. It holds a pointer that went through
    /// _encode_pointer, so it must be decoded before it is dereferenced.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static unsafe delegate*<void>* __onexitbegin_app_domain;
    /// <summary>
    /// This is the end marker of the app-domain exit list. _initatexit_app_domain sets it equal to
    /// the start, which means the list is empty.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static unsafe delegate*<void>* __onexitend_app_domain;
    /// <summary>
    /// EnsureStoredHandle adds one to this count. DecrementRefCount and ReleaseRefCount subtract
    /// one, and they call nd when the count reaches exactly zero.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static int nativeRefCount;
    /// <summary>
    /// This holds a raw GCHandle value as a pointer, and null means no handle is stored.
    /// GetStoredHandleValue turns it back into a boxed GCHandle.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static unsafe void* storedHandle;

    /// <summary>
    /// This binds to the debug C runtime through an explicit exported entry point instead of the
    /// method name, using the cdecl convention. The block it returns is a raw native pointer that
    /// the garbage collector does not track.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("msvcr120d.dll", EntryPoint = "??2@YAPAXI@Z", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* AllocateMemory(ulong p0);
    /// <summary>
    /// This is the native release routine in the same runtime DLL as AllocateMemory, called with
    /// cdecl.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("msvcr120d.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern unsafe void delete(void* p0);

    /// <summary>
    /// This declaration has no DllImport. The Unmanaged and PreserveSig flags mark its body as
    /// native code inside this module, so the native signature is used unchanged.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* _getFiberPtrId();
    /// <summary>
    /// This takes an integer code and passes it to the runtime DLL with cdecl.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("msvcr120d.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern void _amsg_exit(int p0);
    /// <summary>
    /// Like _getFiberPtrId, this is implemented in native code inside the module and takes no
    /// arguments.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern void __security_init_cookie();
    [System.Runtime.InteropServices.DllImport("msvcr120d.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern void Sleep(uint p0);
    /// <summary>
    /// The string and the exception are marshalled across a cdecl boundary. InitializeNativeModule
    /// calls this with the message stored in the handle slot.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("msvcr120d.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern void LogError(string p0, System.Exception p1);
    [System.Runtime.InteropServices.DllImport("msvcr120d.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern void LogMessage(string p0);
    [System.Runtime.InteropServices.DllImport("msvcr120d.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern void FlushLog();
    /// <summary>
    /// ReleaseUnloadReference calls this to pair the exception that failed startup with a second
    /// exception thrown during cleanup. The second argument is null when the cleanup failure was
    /// not a System.Exception.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("msvcr120d.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern void ChainException(System.Exception p0, System.Exception p1);
    /// <summary>
    /// OnUnloadRegistrationFailed passes OnAppDomainUnload here as the handler.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("msvcr120d.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern void RegisterUnloadHandler(System.EventHandler p0);
    [System.Runtime.InteropServices.DllImport("msvcr120d.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern void _cexit();
    [System.Runtime.InteropServices.DllImport("msvcr120d.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern void terminate();
    /// <summary>
    /// This pointer encoder and _decode_pointer work as a pair. Both _initatexit methods store only
    /// encoded pointers, so any reader has to call _decode_pointer before using the exit lists.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("msvcr120d.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* _encode_pointer(void* p0);
    [System.Runtime.InteropServices.DllImport("msvcr120d.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* _decode_pointer(void* p0);
    [System.Runtime.InteropServices.DllImport("msvcr120d.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* _encoded_null();
    [System.Runtime.InteropServices.DllImport("msvcr120d.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern unsafe int __FrameUnwindFilter(_EXCEPTION_POINTERS* p0);
    /// <summary>
    /// Every native predicate below uses MarshalAs U1 on its return value, so the result is read as
    /// a single byte rather than a four-byte Win32 BOOL.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public static extern unsafe bool IsSinkMatchingSource(MediaSink* p0, MediaSource* p1);
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public static extern unsafe bool IsSinkActive(MediaSink* p0);
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern unsafe void ReleaseSink(MediaSink* p0);
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public static extern unsafe bool IsSinkReady(MediaSink* p0);
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public static extern unsafe bool IsMediumActive(Medium* p0);
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public static extern unsafe bool IsMediumLive(Medium* p0);
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public static extern unsafe bool IsMediumOpen(Medium* p0);
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public static extern unsafe bool IsMediumPaused(Medium* p0);
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public static extern unsafe bool IsMediumEnabled(Medium* p0);
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public static extern unsafe bool IsMediumValid(Medium* p0);
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern unsafe void ReleaseBuffer(void* p0);
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern unsafe void CloseSink(MediaSink* p0);
    /// <summary>
    /// This takes an existing MediaSink pointer and a UsageEnvironment pointer and returns a
    /// MediaSink pointer, with PreserveSig keeping the native signature exactly.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern unsafe MediaSink* CreateSinkFor(MediaSink* p0, UsageEnvironment* p1);
    /// <summary>
    /// This returns the runtime's array of stream structures as a raw _iobuf pointer.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("msvcr120d.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern unsafe _iobuf* __iob_func();
    /// <summary>
    /// The byte count is a 64-bit ulong that matches a 64-bit size_t. The method returns the
    /// destination pointer it is given.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("msvcr120d.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern unsafe void* memcpy(void* p0, void* p1, ulong p2);
    /// <summary>
    /// This returns its results through caller-owned pointer slots: three string out-pointers and
    /// two bool out-flags next to the client and request record. Each slot must point at writable
    /// storage before the call.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public static extern unsafe bool ReadRequestResponse(RTSPClient* p0, RTSPClient.RequestRecord* p1, sbyte** p2, bool* p3, sbyte** p4, sbyte** p5, bool* p6);
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern unsafe uint GetRequestStatus(RTSPClient* p0, RTSPClient.RequestRecord* p1);
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public static extern unsafe bool IsClientConnected(RTSPClient* p0);
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public static extern unsafe bool IsMediumReady(Medium* p0);
    /// <summary>
    /// This takes two C-string pointers, two ints and a ushort, and returns an RTSPClient pointer.
    /// The strings are raw sbyte pointers, so the caller owns their memory and their terminators.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern unsafe RTSPClient* CreateClient(RTSPClient* p0, UsageEnvironment* p1, sbyte* p2, int p3, sbyte* p4, ushort p5, int p6);
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public static extern unsafe bool IsEnvironmentAlive(UsageEnvironment* p0);
    /// <summary>
    /// The trailing bool parameter is marshalled as one byte, the same U1 convention used for the
    /// return values.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern unsafe Authenticator* SetAuthenticatorCredentials(Authenticator* p0, sbyte* p1, sbyte* p2, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool p3);
    /// <summary>
    /// The environment is built on a scheduler, so CreateTaskScheduler has to produce that
    /// scheduler first.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern unsafe BasicUsageEnvironment* CreateUsageEnvironment(TaskScheduler* p0);
    /// <summary>
    /// This returns a BasicTaskScheduler pointer, which is the kind of scheduler
    /// CreateUsageEnvironment takes.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern unsafe BasicTaskScheduler* CreateTaskScheduler(uint p0);
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    public static extern unsafe bool HasSubsessionTrack(MediaSubsession* p0, int p1);
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern unsafe MediaSession* CreateMediaSession(UsageEnvironment* p0, sbyte* p1);
    /// <summary>
    /// This steps an iterator made by CreateSubsessionIterator. Once iteration is finished,
    /// ReleaseSubsessionIterator must release that same iterator.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern unsafe MediaSubsession* NextSubsession(MediaSubsessionIterator* p0);
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern unsafe void ReleaseSubsessionIterator(MediaSubsessionIterator* p0);
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern unsafe MediaSubsessionIterator* CreateSubsessionIterator(MediaSubsessionIterator* p0, MediaSession* p1);
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern unsafe void CloseMedium(Medium* p0);
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern unsafe void ShutdownClient(RTSPClient* p0);
    /// <summary>
    /// This compares two null-terminated byte strings. Zero means they are equal, and a negative or
    /// positive result gives their order.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("msvcr120d.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern unsafe int strcmp(sbyte* p0, sbyte* p1);
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern unsafe sbyte* GetSubsessionAttribute(MediaSubsession* p0, sbyte* p1);
    /// <summary>
    /// Despite the method name, this returns the subsession's fmtp_config() pointer directly. No
    /// copy is made, so the string lives as long as the subsession keeps it.
    /// </summary>
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static unsafe sbyte* GetSubsessionName(MediaSubsession* p0) { return p0->fmtp_config(); }
    /// <summary>
    /// The strstr wrapper lower in this class calls this.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("msvcr120d.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern unsafe sbyte* FindSubstring(sbyte* p0, sbyte* p1);

    /// <summary>
    /// uint.MaxValue is the "no reason recorded" sentinel, so any other stored value counts as a
    /// recorded DllMain reason.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool HasDllMainReason() {
        return __native_dllmain_reason != uint.MaxValue;
    }
    /// <summary>
    /// The value 1 matches the Windows DLL_PROCESS_ATTACH notification code.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool IsDllMainProcessAttach() {
        return __native_dllmain_reason == 1u;
    }
    /// <summary>
    /// The value 0 matches the Windows DLL_PROCESS_DETACH notification code.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool IsDllMainProcessDetach() {
        return __native_dllmain_reason == 0u;
    }
    /// <summary>
    /// This uses the same uint.MaxValue sentinel as HasDllMainReason, applied to the vcclrit
    /// reason.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool HasVcclritReason() {
        return __native_vcclrit_reason != uint.MaxValue;
    }
    /// <summary>
    /// This returns false only when a DllMain reason is recorded, no vcclrit reason is set, and
    /// that reason is process attach or detach. For example, reason 1 with vcclrit at MaxValue
    /// gives false, while reason 2 with vcclrit unset gives true.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool CanRunNativeStartup() {
        return !HasDllMainReason() || HasVcclritReason() || (!IsDllMainProcessAttach() && !IsDllMainProcessDetach());
    }
    /// <summary>
    /// The cookie argument is never read. The method only keeps a boxed int alive through
    /// GC.KeepAlive and then returns 0.
    /// </summary>
    internal static unsafe int HoldCookieAlive(void* cookie) {
        System.GC.KeepAlive((object)int.MaxValue);
        return 0;
    }
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool IsNativeInitializing() {
        // This is true in two cases: lt() holds and db is false, or lu() holds, de is false and
        // the native startup state is still __uninitialized.
        return (lt() && !db) || (lu() && !de && __native_startup_state == __enative_startup_state.__uninitialized);
    }
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool IsNativeReady() {
        return dd;
    }
    /// <summary>
    /// Each Reset method below writes one shared field back to its initial value: 0, false or
    /// NotStarted.
    /// </summary>
    internal static void ResetUnloadRequested() {
        unloadRequested = 0;
    }
    internal static void ResetExitSignal() {
        exitSignalled = 0;
    }
    internal static void ResetExitPending() {
        appExitPending = false;
    }
    internal static void ResetDefaultAppDomainState() {
        defaultAppDomainState = b.Progress.State.NotStarted;
    }
    internal static void ResetUnloadState() {
        unloadState = b.Progress.State.NotStarted;
    }
    internal static void ResetShutdownState() {
        shutdownState = b.Progress.State.NotStarted;
    }
    internal static void ResetRegistrationState() {
        registrationState = b.Progress.State.NotStarted;
    }
    /// <summary>
    /// Before the call, the slot at stop_ptr must already hold a live GCHandle from
    /// AllocateHandleHolder. A zero slot makes the handle conversion throw before the message is
    /// stored. After the failure text is stored, lx runs.
    /// </summary>
    internal static unsafe void OnDefaultAppDomainFailed(b.LanguageSupport* stop_ptr) {
        SetGCHandleTarget((HandleSlot*)stop_ptr, "The C++ module failed to load while attempting to initialize the default appdomain.\n");
        lx();
    }
    /// <summary>
    /// This stores the failure text first and then registers OnAppDomainUnload. If registration
    /// then throws, the message already in the slot describes the failure.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static unsafe void OnUnloadRegistrationFailed(b.LanguageSupport* stop_ptr) {
        SetGCHandleTarget((HandleSlot*)stop_ptr, "The C++ module failed to load during registration for the unload events.\n");
        RegisterUnloadHandler(new System.EventHandler(OnAppDomainUnload));
    }
    internal static void NotifyAppExit() {
        _app_exit_callback();
    }
    /// <summary>
    /// This runs _exit_callback and then clears db. Only when dn is set does it call _cexit, reset
    /// the native startup state to __uninitialized and clear dn, in that order. It always clears de
    /// and returns 0, and it never reads the cookie.
    /// </summary>
    internal static unsafe int HandleExitCallback(void* cookie) {
        _exit_callback();
        db = false;
        if (dn) {
            _cexit();
            __native_startup_state = __enative_startup_state.__uninitialized;
            dn = false;
        }
        de = false;
        return 0;
    }
    [System.Runtime.ConstrainedExecution.ReliabilityContract(System.Runtime.ConstrainedExecution.Consistency.WillNotCorruptState, System.Runtime.ConstrainedExecution.Cer.Success)]
    [System.Runtime.ConstrainedExecution.PrePrepareMethod]
    internal static void OnAppDomainUnload(object source, System.EventArgs arguments) {
        // Both conditions must hold: an unload was requested, and this caller is the first to swap
        // exitSignalled from 0 to 1. A second unload event sees 1 and skips all of the work.
        if (unloadRequested != 0 && System.Threading.Interlocked.Exchange(ref exitSignalled, 1) == 0) {
            // This records whether the decrement reached zero before _app_exit_callback runs. For
            // example, when df goes from 1 to 0, val is true and mo runs after the callback.
            bool val = System.Threading.Interlocked.Decrement(ref df) == 0;
            _app_exit_callback();
            if (val) {
                mo();
            }
        }
    }
    /// <summary>
    /// This undoes the df increment that InitializeNativeModule made, using the same decrement,
    /// exit-callback and mo sequence as OnAppDomainUnload but without the unloadRequested check. If
    /// cleanup throws, ChainException pairs the new exception with innerException instead of
    /// letting it escape.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    [System.Runtime.ConstrainedExecution.ReliabilityContract(System.Runtime.ConstrainedExecution.Consistency.WillNotCorruptState, System.Runtime.ConstrainedExecution.Cer.Success)]
    internal static unsafe void ReleaseUnloadReference(b.LanguageSupport* stop_ptr, System.Exception innerException) {
        try {
            bool managedexecutable = (System.Threading.Interlocked.Decrement(ref df)) == 0;
            NotifyAppExit();
            if (managedexecutable) {
                mo();
            }
        } catch (System.Exception exception) {
            ChainException(innerException, exception);
        } catch {
            // This catch takes exceptions that are not System.Exception objects, so there is no
            // managed exception to chain and null is passed.
            ChainException(innerException, null);
        }
    }
    /// <summary>
    /// This sets the default failure text, increments df, and runs ml. On any exception it releases
    /// the increment, but only if the increment happened, and then logs whatever string the handle
    /// slot holds at that point.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    [System.Runtime.ConstrainedExecution.ReliabilityContract(System.Runtime.ConstrainedExecution.Consistency.WillNotCorruptState, System.Runtime.ConstrainedExecution.Cer.Success)]
    internal static unsafe void InitializeNativeModule(b.LanguageSupport* stop_ptr) {
        bool interlockCalled = false;
        System.Runtime.CompilerServices.RuntimeHelpers.PrepareConstrainedRegions();
        try {
            SetGCHandleTarget((HandleSlot*)stop_ptr, "The C++ module failed to load.\n");
            // The increment and the flag assignment sit in a finally block, which the runtime does
            // not interrupt with an asynchronous thread abort. That keeps interlockCalled true
            // exactly when df was incremented, so the catch blocks release only a reference that
            // was taken.
            System.Runtime.CompilerServices.RuntimeHelpers.PrepareConstrainedRegions();
            try {
            } finally {
                System.Threading.Interlocked.Increment(ref df);
                interlockCalled = true;
            }
            // If ml fails, control reaches the catch blocks with interlockCalled already true.
            ml(stop_ptr);
        } catch (System.Exception e) {
            if (interlockCalled) {
                ReleaseUnloadReference(stop_ptr, e);
            }
            LogError(GetGCHandleTarget((HandleSlot*)stop_ptr), e);
        } catch {
            if (interlockCalled) {
                ReleaseUnloadReference(stop_ptr, null);
            }
            LogError(GetGCHandleTarget((HandleSlot*)stop_ptr), (System.Exception)null);
        }
    }
    /// <summary>
    /// This allocates a handle into the slot and returns the same pointer, so it can be passed
    /// straight to the other slot methods. FreeHandleHolder is its counterpart.
    /// </summary>
    internal static unsafe b.LanguageSupport* AllocateHandleHolder(b.LanguageSupport* stop_ptr) {
        AllocGCHandle((HandleSlot*)stop_ptr);
        return stop_ptr;
    }
    internal static unsafe void FreeHandleHolder(b.LanguageSupport* stop_ptr) {
        FreeGCHandle((HandleSlot*)stop_ptr);
    }
    [System.Diagnostics.DebuggerStepThrough]
    internal static unsafe HandleSlot* AllocGCHandle(HandleSlot* stop_ptr) {
        // GCHandle.Alloc(null) creates a Normal handle with no target. The handle's IntPtr is
        // written as a 64-bit value, so the slot needs at least 8 writable bytes.
        System.IntPtr gchptr = (System.IntPtr)(System.Runtime.InteropServices.GCHandle.Alloc(null));
        *(long*)stop_ptr = (long)gchptr;
        return stop_ptr;
    }
    /// <summary>
    /// After freeing, this zeroes the slot. Calling it again on that slot fails, because a zero
    /// value cannot be converted back into a handle.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static unsafe void FreeGCHandle(HandleSlot* stop_ptr) {
        System.IntPtr gchptr = (System.IntPtr)(*(long *)stop_ptr);
        System.Runtime.InteropServices.GCHandle gch = (System.Runtime.InteropServices.GCHandle)gchptr;
        gch.Free();
        *(long*)stop_ptr = 0;
    }
    /// <summary>
    /// This replaces the handle's target with the given string and returns the slot pointer
    /// unchanged.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    internal static unsafe HandleSlot* SetGCHandleTarget(HandleSlot* stop_ptr, string value) {
        System.IntPtr gchptr = (System.IntPtr)(*(long *)stop_ptr);
        System.Runtime.InteropServices.GCHandle gch = (System.Runtime.InteropServices.GCHandle)gchptr;
        gch.Target = value;
        return stop_ptr;
    }
    /// <summary>
    /// This casts the target to string. It returns null when the target is null and throws
    /// InvalidCastException if the target is some other type.
    /// </summary>
    internal static unsafe string GetGCHandleTarget(HandleSlot* stop_ptr) {
        System.IntPtr gchptr = (System.IntPtr)(*(long *)stop_ptr);
        System.Runtime.InteropServices.GCHandle gch = (System.Runtime.InteropServices.GCHandle)gchptr;
        return (string)gch.Target;
    }
    [System.Diagnostics.DebuggerStepThrough]
    internal static unsafe System.ValueType GetStoredHandleValue() {
        if (storedHandle != null) {
            System.IntPtr gchptr = (System.IntPtr)(storedHandle);
            return (System.ValueType)System.Runtime.InteropServices.GCHandle.FromIntPtr(gchptr);
        }
        return null;
    }
    [System.Diagnostics.DebuggerStepThrough]
    internal static unsafe void StoreHandleValue(object value) {
        // This clears the raw pointer first and then passes value to nb.
        storedHandle = null;
        nb(value);
    }
    [System.Diagnostics.DebuggerStepThrough]
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool HasStoredHandle() {
        // A handle counts as present only when nc() returns a non-null object.
        return nc() != null;
    }
    [System.Diagnostics.DebuggerStepThrough]
    internal static unsafe void EnsureStoredHandle() {
        if (!HasStoredHandle()) {
            object value;
            value = new object();
            storedHandle = null;
            nb(value);
            nativeRefCount = 0;
        }
        nativeRefCount = nativeRefCount + 1;
    }
    [System.Diagnostics.DebuggerStepThrough]
    internal static void DecrementRefCount() {
        nativeRefCount = nativeRefCount - 1;
        if (nativeRefCount == 0) {
            nd();
        }
    }
    [System.Diagnostics.DebuggerStepThrough]
    internal static void EnterStoredLock() {
        System.Threading.Monitor.Enter(nc());
    }
    [System.Diagnostics.DebuggerStepThrough]
    internal static void ExitStoredLock() {
        System.Threading.Monitor.Exit(nc());
    }
    [System.Diagnostics.DebuggerStepThrough]
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool TryEnterStoredLock() {
        bool weLocked = false;
        if (HasStoredHandle()) {
            System.Threading.Monitor.Enter(nc());
            weLocked = true;
        }
        return weLocked;
    }
    [System.Diagnostics.DebuggerStepThrough]
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool TryExitStoredLock() {
        bool weLocked = false;
        if (HasStoredHandle()) {
            System.Threading.Monitor.Exit(nc());
            weLocked = true;
        }
        return weLocked;
    }
    [System.Diagnostics.DebuggerStepThrough]
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool EnsureAndCheckHandle() {
        EnsureStoredHandle();
        return HasStoredHandle();
    }
    [System.Diagnostics.DebuggerStepThrough]
    internal static void ReleaseRefCount() {
        nativeRefCount = nativeRefCount - 1;
        if (nativeRefCount == 0) {
            nd();
        }
    }
    [System.Diagnostics.DebuggerStepThrough]
    internal static unsafe int _initatexit_m() {
        bool _initialize = true;
        int ret = 0;
        if (EnsureAndCheckHandle() == _initialize) {
            // AllocHGlobal memory is not managed by the garbage collector and stays allocated
            // until Marshal.FreeHGlobal is called on it.
            System.IntPtr memAllocated = System.Runtime.InteropServices.Marshal.AllocHGlobal(8 * 32);
            fc = (delegate* <void>*)(_encode_pointer(memAllocated.ToPointer()));
            fd = fc;
            fb = 32;
            ret = 1;
        }
        return ret;
    }
    [System.Diagnostics.DebuggerStepThrough]
    internal static unsafe int _initatexit_app_domain() {
        bool _initialize = true;
        if (EnsureAndCheckHandle() == _initialize) {
            System.IntPtr memAllocated = System.Runtime.InteropServices.Marshal.AllocHGlobal(8 * 32);
            __onexitbegin_app_domain = (delegate* <void>*)(_encode_pointer(memAllocated.ToPointer()));
            __onexitend_app_domain = __onexitbegin_app_domain;
            __exit_list_size_app_domain = 32;
        }
        return 1;
    }
    [System.Diagnostics.DebuggerStepThrough]
    internal static System.ModuleHandle GetThisModuleHandle() {
        return typeof(b.ThisModule).Module.ModuleHandle;
    }
    [System.Diagnostics.DebuggerStepThrough]
    internal static unsafe delegate* <void *> ResolveMethodPointer(delegate* <void *> methodToken) {
        System.ModuleHandle module = GetThisModuleHandle();
        System.RuntimeMethodHandle handle = module.ResolveMethodHandle((int)((nint)(methodToken)));
        System.IntPtr ptr = handle.GetFunctionPointer();
        return (delegate* <void *>)(ptr.ToPointer());
    }
    internal static unsafe sbyte* strstr(sbyte* _Str, sbyte* _SubStr) {
        // The result of FindSubstring is returned unchanged.
        sbyte* ptr = FindSubstring(_Str, _SubStr);
        return ptr;
    }
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool RegisterClientInstance(libRTSPClient.CRTSPClient instance) {
        int i;
        bool flag = false;
        System.Threading.Monitor.Enter(libRTSPClient.CRTSPClient.Instances);
        for (i = 0; i < 8192; i++) {
            if (libRTSPClient.CRTSPClient.Instances[i] == null) {
                libRTSPClient.CRTSPClient.Instances[i] = instance;
                instance._index = i;
                flag = true;
                break;
            }
        }
        System.Threading.Monitor.Exit(libRTSPClient.CRTSPClient.Instances);
        return flag;
    }
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool UnregisterClientInstance(libRTSPClient.CRTSPClient instance) {
        int i;
        bool flag = false;
        System.Threading.Monitor.Enter(libRTSPClient.CRTSPClient.Instances);
        i = System.Array.IndexOf(libRTSPClient.CRTSPClient.Instances, instance);
        if (i >= 0) {
            libRTSPClient.CRTSPClient.Instances[i]._index = -1;
            libRTSPClient.CRTSPClient.Instances[i] = null;
            flag = true;
        }
        System.Threading.Monitor.Exit(libRTSPClient.CRTSPClient.Instances);
        return flag;
    }
    internal static unsafe void SetStopFlag(void * stop_ptr) {
        *((sbyte*)(stop_ptr)) = 1;
    }
    /// <summary>
    /// This looks up the slot by the index that RegisterClientInstance recorded in _index, without
    /// taking the Instances lock, and forwards the frame arguments unchanged to RaiseRTPEvent. An
    /// empty slot throws NullReferenceException, and an index outside 0 to 8191 throws
    /// IndexOutOfRangeException.
    /// </summary>
    internal static unsafe void DispatchRtpFrame(uint frameSize, timeval presentationTime, System.Byte* data, MediaSubsession* subsession, int instance_index) {
        libRTSPClient.CRTSPClient instance = null;
        instance = libRTSPClient.CRTSPClient.Instances[instance_index];
        instance.RaiseRTPEvent(frameSize, presentationTime, data, subsession);
    }
}
