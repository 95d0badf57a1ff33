internal partial class Module1
{
    /// <summary>
    /// FixedAddressValueType keeps each static in this group at one address for the life of its app
    /// domain, so native code can hold pointers to it. Uninitialized starts at 0, and DomainUnload
    /// swaps it to 1 with Interlocked.Exchange, so only the first unload call that finds 0 does the
    /// teardown. ResetUninitialized puts it back to 0.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static int Uninitialized;

    /// <summary>
    /// ResetPerAppDomainState sets this back to b.Progress.State.NotStarted. VtablesState,
    /// NativeState and PerProcessState below are reset the same way through their own Reset
    /// methods.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static b.Progress.State PerAppDomainState;

    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static bool IsDefaultDomain;

    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static b.Progress.State NativeState;

    /// <summary>
    /// DomainUnload does nothing while this is 0, not even the decrement of ax.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static int Initialized;

    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static b.Progress.State VtablesState;

    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static b.Progress.State PerProcessState;

    /// <summary>
    /// _initatexit_app_domain sets this to 32 when it allocates the 128-byte app-domain exit list.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static uint __exit_list_size_app_domain;

    /// <summary>
    /// Holds the start of the app-domain exit list in the form returned by _encode_pointer, so it
    /// must go through _decode_pointer before it is dereferenced. It is set equal to
    /// __onexitend_app_domain when the list is created.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal unsafe static delegate*<void>* __onexitbegin_app_domain;

    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal unsafe static delegate*<void>* __onexitend_app_domain;

    /// <summary>
    /// Raw GCHandle value for the lock. GetLockHandle treats null as no handle and otherwise
    /// rebuilds the GCHandle with FromIntPtr. SetLockObject and AddLockRef set it to null before
    /// calling dq.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal unsafe static void* LockHandle;

    /// <summary>
    /// AddLockRef zeroes this when it first creates the lock object and then adds one.
    /// RemoveLockRef and ReleaseLock call ds when it drops to 0. Example: two AddLockRef calls give
    /// 2, and only the second release reaches 0.
    /// </summary>
    [System.Runtime.CompilerServices.FixedAddressValueType]
    internal static int LockRefCount;

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public unsafe static extern void* _getFiberPtrId();

    [System.Runtime.InteropServices.DllImport("msvcrt.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public extern static void _amsg_exit(int p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public static extern void __security_init_cookie();

    [System.Runtime.InteropServices.DllImport("kernel32.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public extern static void Sleep(uint p0);

    /// <summary>
    /// Both overloads go to the same msvcm90 export. Initialize uses the two-argument form with the
    /// message kept in its GC root, passing a null exception when the thrown object was not a
    /// System.Exception.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("msvcm90.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public extern static void ThrowModuleLoadException(string p0, System.Exception p1);

    [System.Runtime.InteropServices.DllImport("msvcm90.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public extern static void ThrowModuleLoadException(string p0);

    [System.Runtime.InteropServices.DllImport("msvcm90.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public extern static void AbortModuleLoad();

    /// <summary>
    /// Cleanup uses this when undoing a failed load itself fails. p0 is the original load exception
    /// and p1 the cleanup exception, or null for a thrown object that is not a System.Exception.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("msvcm90.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public extern static void ThrowNestedModuleLoadException(System.Exception p0, System.Exception p1);

    /// <summary>
    /// InitializeUninitializer passes a delegate to DomainUnload here.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("msvcm90.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public extern static void RegisterModuleUninitializer(System.EventHandler p0);

    /// <summary>
    /// _cexit runs the C runtime's exit-time cleanup, such as atexit handlers and stream flushing,
    /// but returns to the caller instead of ending the process.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("msvcrt.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public extern static void _cexit();

    /// <summary>
    /// _encode_pointer and _decode_pointer are inverses, so a pointer stored encoded must be
    /// decoded before use. _encoded_null gives the encoded form of null for comparisons.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("msvcrt.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public unsafe static extern void* _encode_pointer(void* p0);

    [System.Runtime.InteropServices.DllImport("msvcrt.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public unsafe static extern void* _decode_pointer(void* p0);

    [System.Runtime.InteropServices.DllImport("msvcrt.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public unsafe static extern void* _encoded_null();

    [System.Runtime.InteropServices.DllImport("msvcrt.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public unsafe static extern int __FrameUnwindFilter(_EXCEPTION_POINTERS* p0);

    /// <summary>
    /// Like the other winmm calls here, this returns an MMRESULT where 0 means success. p2 is the
    /// byte size of the wavehdr_tag passed as p1. A header must be prepared before it is queued
    /// with the device, and unprepared before it is freed.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("winmm.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public unsafe static extern uint waveInPrepareHeader(HWAVEIN__* p0, wavehdr_tag* p1, uint p2);

    [System.Runtime.InteropServices.DllImport("msvcrt.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public unsafe static extern void* memset(void* p0, int p1, uint p2);

    [System.Runtime.InteropServices.DllImport("msvcrt.dll", EntryPoint = "malloc", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public unsafe static extern void* @new(uint p0);

    [System.Runtime.InteropServices.DllImport("winmm.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public unsafe static extern uint waveInStart(HWAVEIN__* p0);

    /// <summary>
    /// p0 receives the opened handle, p1 is the device id and p2 the requested format. p3 and p4
    /// are the callback and its instance data, and the flags in p5 say how p3 is interpreted.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("winmm.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public unsafe static extern uint waveInOpen(HWAVEIN__** p0, uint p1, tWAVEFORMATEX* p2, nint p3, nint p4, uint p5);

    [System.Runtime.InteropServices.DllImport("msvcrt.dll", EntryPoint = "free", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public unsafe static extern void delete(void* p0);

    [System.Runtime.InteropServices.DllImport("winmm.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public unsafe static extern uint waveInUnprepareHeader(HWAVEIN__* p0, wavehdr_tag* p1, uint p2);

    [System.Runtime.InteropServices.DllImport("winmm.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public unsafe static extern uint waveInClose(HWAVEIN__* p0);

    [System.Runtime.InteropServices.DllImport("winmm.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public unsafe static extern uint waveInStop(HWAVEIN__* p0);

    /// <summary>
    /// The header passed here must already have been through waveInPrepareHeader for the same
    /// handle.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("winmm.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public unsafe static extern uint waveInAddBuffer(HWAVEIN__* p0, wavehdr_tag* p1, uint p2);

    [System.Runtime.InteropServices.DllImport("winmm.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public unsafe static extern uint waveOutPrepareHeader(HWAVEOUT__* p0, wavehdr_tag* p1, uint p2);

    /// <summary>
    /// Same parameter layout as waveInOpen, except that p0 receives a playback handle.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("winmm.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public unsafe static extern uint waveOutOpen(HWAVEOUT__** p0, uint p1, tWAVEFORMATEX* p2, nint p3, nint p4, uint p5);

    [System.Runtime.InteropServices.DllImport("winmm.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public unsafe static extern uint waveOutUnprepareHeader(HWAVEOUT__* p0, wavehdr_tag* p1, uint p2);

    [System.Runtime.InteropServices.DllImport("winmm.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public unsafe static extern uint waveOutClose(HWAVEOUT__* p0);

    /// <summary>
    /// The header and its lpData must stay allocated until the device has finished playing them.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("winmm.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)]
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
    [System.Security.SuppressUnmanagedCodeSecurity]
    public unsafe static extern uint waveOutWrite(HWAVEOUT__* p0, wavehdr_tag* p1, uint p2);

    /// <summary>
    /// U1 marshals the bool as a single byte. UInt32.MaxValue is the marker for being outside
    /// DllMain, so any other value of __native_dllmain_reason means a DllMain call is in progress.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool IsInDllMain()
    {
        return (__native_dllmain_reason != System.UInt32.MaxValue ? 1 : 0) != 0;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool IsInProcessAttach()
    {
        // Reason 1 is the Windows DLL_PROCESS_ATTACH code.
        return (__native_dllmain_reason == 1u ? 1 : 0) != 0;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool IsInProcessDetach()
    {
        // Reason 0 is the Windows DLL_PROCESS_DETACH code.
        return (__native_dllmain_reason == 0u ? 1 : 0) != 0;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool IsInVcclrit()
    {
        // Applies the same UInt32.MaxValue marker to __native_vcclrit_reason.
        return (__native_vcclrit_reason != System.UInt32.MaxValue ? 1 : 0) != 0;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool IsSafeForManagedCode()
    {
        // True when outside DllMain, when a vcclrit reason is set, or when the DllMain reason is
        // neither attach (1) nor detach (0). Example: reason 2 with no vcclrit reason gives true,
        // while reason 1 with the vcclrit reason at UInt32.MaxValue gives false.
        return ((__native_dllmain_reason != System.UInt32.MaxValue ? 1 : 0) == 0 || (__native_vcclrit_reason != System.UInt32.MaxValue ? 1 : 0) != 0 || ((__native_dllmain_reason == 1u ? 1 : 0) == 0 && (__native_dllmain_reason == 0u ? 1 : 0) == 0) ? 1 : 0) != 0;
    }

    /// <summary>
    /// Ignores cookie and returns 0. The KeepAlive call on a boxed constant affects no object the
    /// caller holds.
    /// </summary>
    internal unsafe static int DoNothing(void* cookie)
    {
        System.GC.KeepAlive((System.Int32)System.Int32.MaxValue);
        return 0;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool NeedsInitialization()
    {
        // && binds tighter than ||, so this reads as (ci() && !au) || (cj() && !aw && startup
        // state is __uninitialized), and the startup-state test limits only the second branch.
        // UninitializeDefaultDomain clears au and aw and can reset the startup state, which can
        // make this true again.
        return ((ci() && !au || cj() && !aw && __native_startup_state == __enative_startup_state.__uninitialized) ? 1 : 0) != 0;
    }

    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool NeedsUnloading()
    {
        return av;
    }

    /// <summary>
    /// These Reset methods only restore fields to their starting values. They free nothing and undo
    /// no work done while the fields were set.
    /// </summary>
    internal static void ResetInitialized()
    {
        Initialized = 0;
    }

    internal static void ResetUninitialized()
    {
        Uninitialized = 0;
    }

    internal static void ResetIsDefaultDomain()
    {
        IsDefaultDomain = false;
    }

    internal static void ResetVtablesState()
    {
        VtablesState = b.Progress.State.NotStarted;
    }

    internal static void ResetNativeState()
    {
        NativeState = b.Progress.State.NotStarted;
    }

    internal static void ResetPerProcessState()
    {
        PerProcessState = b.Progress.State.NotStarted;
    }

    internal static void ResetPerAppDomainState()
    {
        PerAppDomainState = b.Progress.State.NotStarted;
    }

    internal unsafe static void InitializeDefaultAppDomain(b.LanguageSupport* e)
    {
        // The message goes into e's GC root before cm runs. Any failure reported afterwards
        // through GcRootValue, as Initialize's catch blocks do, then carries this phase-specific
        // text.
        AssignGcRoot((f*)e, "The C++ module failed to load while attempting to initialize the default appdomain.\n");
        cm();
    }

    [System.Diagnostics.DebuggerStepThrough]
    internal unsafe static void InitializeUninitializer(b.LanguageSupport* e)
    {
        // The root's message is replaced before registering, the same pattern as above, and
        // DomainUnload becomes the handler handed to msvcm90.
        AssignGcRoot((f*)e, "The C++ module failed to load during registration for the unload events.\n");
        RegisterModuleUninitializer(new System.EventHandler(DomainUnload));
    }

    internal static void UninitializeAppDomain()
    {
        _app_exit_callback();
    }

    /// <summary>
    /// Ignores cookie and returns 0.
    /// </summary>
    internal unsafe static int UninitializeDefaultDomain(void* cookie)
    {
        _exit_callback();
        au = false;
        // bf guards the _cexit call. After _cexit runs, the native startup state goes back to
        // __uninitialized and bf is cleared, so a second call skips _cexit. au and aw are cleared
        // whether or not bf was set.
        if (bf)
        {
            _cexit();
            __native_startup_state = __enative_startup_state.__uninitialized;
            bf = false;
        }

        aw = false;
        return 0;
    }

    [System.Runtime.ConstrainedExecution.PrePrepareMethod]
    [System.Runtime.ConstrainedExecution.ReliabilityContract(System.Runtime.ConstrainedExecution.Consistency.WillNotCorruptState, System.Runtime.ConstrainedExecution.Cer.Success)]
    internal static void DomainUnload(object source, System.EventArgs arguments)
    {
        // Interlocked.Exchange returns the old value, so only the first call that finds
        // Uninitialized at 0 gets past this test. Later or concurrent calls see 1 and return.
        if (Initialized != 0 && System.Threading.Interlocked.Exchange(ref Uninitialized, 1) == 0)
        {
            // The decrement is taken before _app_exit_callback runs, and dd runs only for the call
            // that brings ax to 0. Example: with ax at 2, this call leaves 1 and skips dd.
            bool flag = System.Threading.Interlocked.Decrement(ref ax) == 0;
            _app_exit_callback();
            if (flag)
            {
                dd();
            }
        }
    }

    [System.Runtime.ConstrainedExecution.ReliabilityContract(System.Runtime.ConstrainedExecution.Consistency.WillNotCorruptState, System.Runtime.ConstrainedExecution.Cer.Success)]
    [System.Diagnostics.DebuggerStepThrough]
    internal unsafe static void Cleanup(b.LanguageSupport* e, System.Exception innerException)
    {
        try
        {
            // Undoes the Interlocked.Increment made in Initialize, with the same rule as
            // DomainUnload: dd runs only when ax reaches 0.
            bool flag = System.Threading.Interlocked.Decrement(ref ax) == 0;
            UninitializeAppDomain();
            if (flag)
            {
                dd();
            }
        }
        catch (System.Exception ex)
        {
            // A failure during cleanup is reported together with the original load failure rather
            // than replacing it.
            ThrowNestedModuleLoadException(innerException, ex);
        }
        catch
        {
            // The untyped catch covers thrown objects that are not System.Exception, so no second
            // exception object is available.
            ThrowNestedModuleLoadException(innerException, null);
        }
    }

    [System.Runtime.ConstrainedExecution.ReliabilityContract(System.Runtime.ConstrainedExecution.Consistency.WillNotCorruptState, System.Runtime.ConstrainedExecution.Cer.Success)]
    [System.Diagnostics.DebuggerStepThrough]
    internal unsafe static void Initialize(b.LanguageSupport* e)
    {
        // flag records whether ax has been incremented, so the catch blocks call Cleanup only when
        // there is an increment to undo.
        bool flag = false;
        System.Runtime.CompilerServices.RuntimeHelpers.PrepareConstrainedRegions();
        try
        {
            AssignGcRoot((f*)e, "The C++ module failed to load.\n");
            // The increment and the flag assignment sit in the finally of an empty try after
            // PrepareConstrainedRegions. A finally block is not cut short by a thread abort, so ax
            // and flag cannot fall out of step.
            System.Runtime.CompilerServices.RuntimeHelpers.PrepareConstrainedRegions();
            try
            {
            }
            finally
            {
                System.Threading.Interlocked.Increment(ref ax);
                flag = true;
            }

            // flag is already true here, so any exception from da leads to Cleanup before the load
            // exception is thrown.
            da(e);
        }
        catch (System.Exception ex)
        {
            if (flag)
            {
                Cleanup(e, ex);
            }

            // GcRootValue returns the message last stored in e's root, so the reported text names
            // the latest phase that called AssignGcRoot.
            ThrowModuleLoadException(GcRootValue((f*)e), ex);
        }
        catch
        {
            if (flag)
            {
                Cleanup(e, null);
            }

            // Same reporting for thrown objects that are not System.Exception, with a null
            // exception.
            ThrowModuleLoadException(GcRootValue((f*)e), (System.Exception)null);
        }
    }

    internal unsafe static b.LanguageSupport* ConstructLanguageSupport(b.LanguageSupport* e)
    {
        // e is used as a GC root slot. This must run before any AssignGcRoot or GcRootValue on e,
        // because those read the handle stored here.
        ConstructGcRoot((f*)e);
        return e;
    }

    internal unsafe static void DestructLanguageSupport(b.LanguageSupport* e)
    {
        DestructGcRoot((f*)e);
    }

    [System.Diagnostics.DebuggerStepThrough]
    internal unsafe static f* ConstructGcRoot(f* e)
    {
        // Allocates a normal (strong) GCHandle with no target and stores its integer value in the
        // first 32-bit field at e. AssignGcRoot fills in the target later.
        System.IntPtr intPtr = (nint)System.Runtime.InteropServices.GCHandle.Alloc((object)null);
        *(System.Int32*)e = (System.Int32)intPtr.ToPointer();
        return e;
    }

    [System.Diagnostics.DebuggerStepThrough]
    internal unsafe static void DestructGcRoot(f* e)
    {
        System.IntPtr p = new System.IntPtr(*(System.Int32*)e);
        System.Runtime.InteropServices.GCHandle gCHandle = (System.Runtime.InteropServices.GCHandle)p;
        // Frees the handle and zeroes the slot. Each ConstructGcRoot must be paired with one call
        // here.
        gCHandle.Free();
        *(System.Int32*)e = 0;
    }

    [System.Diagnostics.DebuggerStepThrough]
    internal unsafe static f* AssignGcRoot(f* e, string value)
    {
        System.IntPtr p = new System.IntPtr(*(System.Int32*)e);
        System.Runtime.InteropServices.GCHandle gCHandle = (System.Runtime.InteropServices.GCHandle)p;
        // Only the target of the existing handle changes. The handle value in the slot stays the
        // same, so nothing is allocated or freed.
        gCHandle.Target = (System.Object)value;
        return e;
    }

    internal unsafe static string GcRootValue(f* e)
    {
        System.IntPtr p = new System.IntPtr(*(System.Int32*)e);
        System.Runtime.InteropServices.GCHandle gCHandle = (System.Runtime.InteropServices.GCHandle)p;
        // Returns null if AssignGcRoot has not run since ConstructGcRoot, because the handle was
        // created with a null target.
        return (System.String)gCHandle.Target;
    }

    [System.Diagnostics.DebuggerStepThrough]
    internal unsafe static System.ValueType GetLockHandle()
    {
        // Returns a boxed GCHandle rebuilt from LockHandle, or null when no handle value is
        // stored, so callers must test for null before unboxing.
        if (LockHandle != null)
        {
            System.IntPtr intPtr = new System.IntPtr(LockHandle);
            return (System.ValueType)System.Runtime.InteropServices.GCHandle.FromIntPtr(intPtr);
        }

        return null;
    }

    [System.Diagnostics.DebuggerStepThrough]
    internal unsafe static void SetLockObject(object value)
    {
        LockHandle = null;
        dq(value);
    }

    [System.Diagnostics.DebuggerStepThrough]
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool IsLockInitialized()
    {
        // The lock counts as initialised exactly when dr returns a non-null object.
        return (dr() != null ? 1 : 0) != 0;
    }

    [System.Diagnostics.DebuggerStepThrough]
    internal unsafe static void AddLockRef()
    {
        // On first use a fresh object is installed and the count restarts at 0, so the increment
        // below leaves 1. Later calls only increment. Example: three calls on a fresh module give
        // 3.
        if (!IsLockInitialized())
        {
            object value = new object();
            LockHandle = null;
            dq(value);
            LockRefCount = 0;
        }

        LockRefCount = LockRefCount + 1;
    }

    [System.Diagnostics.DebuggerStepThrough]
    internal static void RemoveLockRef()
    {
        LockRefCount = LockRefCount - 1;
        // ds runs only when the count moves from 1 to 0. ReleaseLock repeats the same steps.
        if (LockRefCount == 0)
        {
            ds();
        }
    }

    [System.Diagnostics.DebuggerStepThrough]
    internal static void EnterLock()
    {
        // Monitor.Enter throws ArgumentNullException if dr returns null, so this needs an
        // initialised lock. TryEnterLock is the form that checks first.
        System.Threading.Monitor.Enter(dr());
    }

    [System.Diagnostics.DebuggerStepThrough]
    internal static void ExitLock()
    {
        System.Threading.Monitor.Exit(dr());
    }

    [System.Diagnostics.DebuggerStepThrough]
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool TryEnterLock()
    {
        bool result = false;
        // The result tells the caller whether the monitor was actually entered, and so whether a
        // matching exit is due.
        if (IsLockInitialized())
        {
            System.Threading.Monitor.Enter(dr());
            result = true;
        }

        return result;
    }

    [System.Diagnostics.DebuggerStepThrough]
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool TryExitLock()
    {
        bool result = false;
        if (IsLockInitialized())
        {
            System.Threading.Monitor.Exit(dr());
            result = true;
        }

        return result;
    }

    [System.Diagnostics.DebuggerStepThrough]
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool InitializeLock()
    {
        // Adds a reference even when it is the first one, then reports whether a lock object now
        // exists.
        AddLockRef();
        return IsLockInitialized();
    }

    [System.Diagnostics.DebuggerStepThrough]
    internal static void ReleaseLock()
    {
        LockRefCount = LockRefCount - 1;
        if (LockRefCount == 0)
        {
            ds();
        }
    }

    [System.Diagnostics.DebuggerStepThrough]
    internal unsafe static System.Int32 _initatexit_m()
    {
        bool flag = true;
        System.Int32 result = 0;
        // The exit list is created only when the lock is ready. result stays 0 otherwise, which
        // callers can test.
        if (InitializeLock() == flag)
        {
            // AllocHGlobal gives 128 bytes of unmanaged memory that the GC does not track. bk
            // stores the block encoded, bl starts equal to bk, and bj is set to 32 as the list
            // size.
            System.IntPtr intPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(128);
            bk = (delegate*<void>*)_encode_pointer(intPtr.ToPointer());
            bl = bk;
            bj = 32u;
            result = 1;
        }

        return result;
    }

    [System.Diagnostics.DebuggerStepThrough]
    internal unsafe static System.Int32 _initatexit_app_domain()
    {
        bool flag = true;
        if (InitializeLock() == flag)
        {
            // Same allocation as _initatexit_m, but stored into the app-domain fields declared at
            // the top of the class.
            System.IntPtr intPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(128);
            __onexitbegin_app_domain = (delegate*<void>*)_encode_pointer(intPtr.ToPointer());
            __onexitend_app_domain = __onexitbegin_app_domain;
            __exit_list_size_app_domain = 32u;
        }

        // Unlike _initatexit_m, this returns 1 whether or not the list was created.
        return 1;
    }

    [System.Diagnostics.DebuggerStepThrough]
    internal static System.ModuleHandle ThisModuleHandle()
    {
        // Handle of the module that defines b.ThisModule; ResolveMethod looks up tokens in it.
        return typeof(b.ThisModule).Module.ModuleHandle;
    }

    [System.Diagnostics.DebuggerStepThrough]
    internal unsafe static delegate*<void*> ResolveMethod(delegate*<void*> methodToken)
    {
        System.ModuleHandle moduleHandle = ThisModuleHandle();
        // The pointer value passed in is read as a metadata token, so only its low 32 bits are
        // used. ResolveMethodHandle throws if the token does not name a method in this module.
        System.RuntimeMethodHandle runtimeMethodHandle = moduleHandle.ResolveMethodHandle((int)methodToken);
        // GetFunctionPointer gives the native entry point of the resolved method, returned typed
        // as a parameterless function pointer.
        System.IntPtr functionPointer = runtimeMethodHandle.GetFunctionPointer();
        return (delegate*<void*>)functionPointer.ToPointer();
    }

    internal unsafe static void FreeWaveInHeader(wavehdr_tag* hdr)
    {
        // The data buffer (lpData) is freed first.
        delete(hdr->lpData);
        // A non-zero dwUser is a GCHandle that must be freed so its target can be collected.
        if (hdr->dwUser != 0)
        {
            // dwUser must hold a value produced by GCHandle.ToIntPtr; zero means no handle is
            // attached.
            System.Runtime.InteropServices.GCHandle gCHandle = System.Runtime.InteropServices.GCHandle.FromIntPtr(hdr->dwUser);
            gCHandle.Free();
        }

        // The header is freed last because lpData and dwUser are read from it first.
        delete((void*)hdr);
    }

    /// <summary>
    /// Same teardown as FreeWaveInHeader, for playback headers: the buffer, then any GCHandle in
    /// dwUser, then the header itself.
    /// </summary>
    internal unsafe static void FreeWaveOutHeader(wavehdr_tag* hdr)
    {
        delete(hdr->lpData);
        if (hdr->dwUser != 0)
        {
            System.Runtime.InteropServices.GCHandle gCHandle = System.Runtime.InteropServices.GCHandle.FromIntPtr(hdr->dwUser);
            gCHandle.Free();
        }

        delete((void*)hdr);
    }
}
