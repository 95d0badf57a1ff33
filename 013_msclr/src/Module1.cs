/*
 * Holds the glue that brings a mixed native and managed module up and down inside an application
 * domain, plus small helpers that work on raw native memory by byte offset. Start-up runs through
 * InitializeModule, InitializeDefaultDomain and RegisterUnloadEvents, each of which first stores a
 * failure message in a GCHandle slot. If a later step throws, InitializeModule reads that message
 * back and reports it. Tear-down runs through OnDomainUnload and ExitCallback, guarded by the
 * shared counters and flags below. A reference-counted monitor and encoded exit lists serve the
 * at-exit registration. The remaining helpers cover BSTRs, VARIANTs, rectangles, colours, auto
 * pointers, facet lists, drawing objects and an H.264 stream parser, all working on structures
 * through pointers and fixed offsets.
 */
using System;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Runtime.InteropServices;
using System.Security;
using System.Threading;

unsafe partial class Module1
{
	/// <summary>
	/// Set to 1 by the first OnDomainUnload that passes its gate; the Interlocked.Exchange there
	/// makes sure the exit callback runs at most once per domain. FixedAddressValueType keeps each
	/// of these statics at one fixed address, so native code can hold pointers to them.
	/// </summary>
	[FixedAddressValueType]
	internal static int exitStarted;
	/// <summary>
	/// Only ResetProgressState1 touches this in the code shown, setting it back to the default
	/// value; the other progress states follow the same pattern.
	/// </summary>
	[FixedAddressValueType]
	internal static c.Progress.State progressState1;
	[FixedAddressValueType]
	internal static bool initFlag;
	[FixedAddressValueType]
	internal static c.Progress.State progressState2;
	/// <summary>
	/// Must be non-zero for OnDomainUnload to do any work; ResetDomainInitialized sets it back to
	/// zero.
	/// </summary>
	[FixedAddressValueType]
	internal static int domainInitialized;
	[FixedAddressValueType]
	internal static c.Progress.State progressState3;
	[FixedAddressValueType]
	internal static c.Progress.State progressState4;
	/// <summary>
	/// Capacity of the per-domain exit list in entries; _initatexit_app_domain sets it to 32 when
	/// it allocates the 128-byte block.
	/// </summary>
	[FixedAddressValueType]
	internal static uint __exit_list_size_app_domain;
	/// <summary>
	/// Encoded pointers to the start and current end of the per-domain exit list; begin equal to
	/// end means the list is empty.
	/// </summary>
	[FixedAddressValueType]
	internal static delegate*<void>* __onexitbegin_app_domain;
	[FixedAddressValueType]
	internal static delegate*<void>* __onexitend_app_domain;
	/// <summary>
	/// Raw GCHandle value for the lock object, or null when none exists; GetLockHandleValue turns
	/// it back into a GCHandle.
	/// </summary>
	[FixedAddressValueType]
	internal static void* lockHandle;
	/// <summary>
	/// Number of outstanding lock references; apn is called when it drops back to zero.
	/// </summary>
	[FixedAddressValueType]
	internal static int lockCount;

	/// <summary>
	/// uint.MaxValue marks "no DllMain reason recorded", so any other value, including 0, counts as
	/// present.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool HasDllMainReason()
	{
		int num;
		if (__native_dllmain_reason == uint.MaxValue)
		{
			num = 0;
		}
		else
		{
			num = 1;
		}
		return (byte)num != 0;
	}

	/// <summary>
	/// True only when the recorded reason equals 1; no other value counts.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool IsDllMainAttach()
	{
		return (byte)((__native_dllmain_reason == 1u) ? 1 : 0) != 0;
	}

	/// <summary>
	/// True only when the recorded reason equals 0, which HasDllMainReason also counts as a present
	/// reason.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool IsDllMainDetach()
	{
		return (byte)((__native_dllmain_reason == 0u) ? 1 : 0) != 0;
	}

	/// <summary>
	/// Same sentinel test as HasDllMainReason, applied to __native_vcclrit_reason.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool HasVcclritReason()
	{
		int num;
		if (__native_vcclrit_reason == uint.MaxValue)
		{
			num = 0;
		}
		else
		{
			num = 1;
		}
		return (byte)num != 0;
	}

	/// <summary>
	/// Checks are made in order. With no DllMain reason it returns true. With any vcclrit reason it
	/// returns true. Otherwise it returns true only if the DllMain reason is neither 1 nor 0. For
	/// example, reason 1 with no vcclrit reason gives false, and reason 3 gives true.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool IsSafeToInitialize()
	{
		int num;
		if (__native_dllmain_reason == uint.MaxValue)
		{
			num = 0;
		}
		else
		{
			num = 1;
		}
		if ((byte)num == 0)
		{
			return true;
		}
		int num2;
		if (__native_vcclrit_reason == uint.MaxValue)
		{
			num2 = 0;
		}
		else
		{
			num2 = 1;
		}
		if ((byte)num2 != 0)
		{
			return true;
		}
		int num3;
		// Inlines IsDllMainAttach and IsDllMainDetach: num3 is 1 only when both tests fail.
		if ((byte)((__native_dllmain_reason == 1u) ? 1 : 0) == 0 && (byte)((__native_dllmain_reason == 0u) ? 1 : 0) == 0)
		{
			num3 = 1;
		}
		else
		{
			num3 = 0;
		}
		return (byte)num3 != 0;
	}

	/// <summary>
	/// Ignores the cookie, keeps a boxed int.MaxValue alive and returns 0.
	/// </summary>
	internal static int KeepAliveCallback(void* cookie)
	{
		GC.KeepAlive((object)int.MaxValue);
		return 0;
	}

	/// <summary>
	/// Because &amp;&amp; binds tighter than ||, the startup-state check applies only to the anh()
	/// branch. ang() with ack unset is enough on its own, whatever the startup state.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool NeedsInitialization()
	{
		int num;
		if (ang() && !ack || anh() && !acm && (int)__native_startup_state == 0)
		{
			num = 1;
		}
		else
		{
			num = 0;
		}
		return (byte)num != 0;
	}

	/// <summary>
	/// Returns the acl flag as is.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool GetStartupFlag()
	{
		return acl;
	}

	internal static void ResetDomainInitialized()
	{
		domainInitialized = 0;
	}

	internal static void ResetExitStarted()
	{
		exitStarted = 0;
	}

	internal static void ResetInitFlag()
	{
		initFlag = false;
	}

	internal static void ResetProgressState3()
	{
		progressState3 = default(c.Progress.State);
	}

	internal static void ResetProgressState2()
	{
		progressState2 = default(c.Progress.State);
	}

	internal static void ResetProgressState4()
	{
		progressState4 = default(c.Progress.State);
	}

	internal static void ResetProgressState1()
	{
		progressState1 = default(c.Progress.State);
	}

	/// <summary>
	/// The message is stored before ank() runs, so a throw from ank() is reported with this text
	/// rather than the generic one set in InitializeModule.
	/// </summary>
	internal static void InitializeDefaultDomain(c.LanguageSupport* languageSupport)
	{
		SetHandleMessage((f*)languageSupport, "The C++ module failed to load while attempting to initialize the default " + "appdomain.\n");
		ank();
	}

	/// <summary>
	/// Stores the failure text first, then hands OnDomainUnload to aui, so a failure during
	/// registration is reported with this message.
	/// </summary>
	[DebuggerStepThrough]
	internal static void RegisterUnloadEvents(c.LanguageSupport* languageSupport)
	{
		SetHandleMessage((f*)languageSupport, "The C++ module failed to load during registration for the unload events" + ".\n");
		aui(new EventHandler(OnDomainUnload));
	}

	internal static void RunAppExitCallback()
	{
		_app_exit_callback();
	}

	/// <summary>
	/// Runs _exit_callback and then clears the flags. _cexit runs, and __native_startup_state is
	/// reset, only when acv was set, and acv is cleared so this part cannot repeat. Always returns
	/// 0.
	/// </summary>
	internal static int ExitCallback(void* cookie)
	{
		_exit_callback();
		ack = false;
		if (acv)
		{
			_cexit();
			__native_startup_state = default(__enative_startup_state);
			acv = false;
		}
		acm = false;
		return 0;
	}

	/// <summary>
	/// The body runs only when the domain was initialised and this call wins the 0-to-1 exchange on
	/// exitStarted. Later calls do nothing.
	/// </summary>
	[PrePrepareMethod]
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	internal static void OnDomainUnload(object source, EventArgs arguments)
	{
		if (domainInitialized != 0 && 0 == Interlocked.Exchange(ref exitStarted, 1))
		{
			// isLast is taken from the decrement before the app exit callback runs, so aob() runs
			// only for the caller that brought acn to zero.
			bool isLast = 0 == Interlocked.Decrement(ref acn);
			_app_exit_callback();
			if (isLast)
			{
				aob();
			}
		}
	}

	/// <summary>
	/// Undoes the acn increment made in InitializeModule and runs the app exit callback. Any
	/// exception from that cleanup is passed to auh together with the original one, so both reach
	/// the report.
	/// </summary>
	[DebuggerStepThrough]
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	internal static void CleanupAfterFailure(c.LanguageSupport* languageSupport, Exception innerException)
	{
		try
		{
			bool isLast = 0 == Interlocked.Decrement(ref acn);
			RunAppExitCallback();
			if (isLast)
			{
				aob();
			}
		}
		catch (Exception exception)
		{
			auh(innerException, exception);
		}
		catch
		{
			// The bare catch handles thrown objects that are not System.Exception, which then have
			// no exception to pass.
			auh(innerException, null);
		}
	}

	/// <summary>
	/// The message slot must already exist through ConstructLanguageSupport, because
	/// SetHandleMessage and GetHandleMessage read the handle from it.
	/// </summary>
	[DebuggerStepThrough]
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	internal static void InitializeModule(c.LanguageSupport* languageSupport)
	{
		bool incremented = false;
		RuntimeHelpers.PrepareConstrainedRegions();
		try
		{
			SetHandleMessage((f*)languageSupport, "The C++ module failed to load.\n");
			// The increment sits in a finally of an empty try inside a constrained region, so a
			// thread abort cannot fall between Interlocked.Increment and setting incremented.
			// Cleanup then undoes the increment only if it happened.
			RuntimeHelpers.PrepareConstrainedRegions();
			try
			{
			}
			finally
			{
				Interlocked.Increment(ref acn);
				incremented = true;
			}
			// Failures from here on are reported with whatever message the latest SetHandleMessage
			// stored, which any() may have replaced through the phase-specific setters.
			any(languageSupport);
		}
		catch (Exception exception)
		{
			// CleanupAfterFailure runs before auf, so the counter and exit callback are handled
			// before the failure is reported.
			if (incremented)
			{
				CleanupAfterFailure(languageSupport, exception);
			}
			auf(GetHandleMessage((f*)languageSupport), exception);
		}
		catch
		{
			if (incremented)
			{
				CleanupAfterFailure(languageSupport, null);
			}
			auf(GetHandleMessage((f*)languageSupport), (Exception)null);
		}
	}

	/// <summary>
	/// The languageSupport pointer doubles as the handle slot: its first four bytes receive the
	/// GCHandle value.
	/// </summary>
	internal static c.LanguageSupport* ConstructLanguageSupport(c.LanguageSupport* languageSupport)
	{
		AllocHandle((f*)languageSupport);
		return languageSupport;
	}

	internal static void DestroyLanguageSupport(c.LanguageSupport* languageSupport)
	{
		FreeHandle((f*)languageSupport);
	}

	/// <summary>
	/// Allocates a GCHandle whose target starts as null and writes its value as a 32-bit int into
	/// the slot. SetHandleMessage later gives it a target.
	/// </summary>
	[DebuggerStepThrough]
	internal static f* AllocHandle(f* handleSlot)
	{
		IntPtr handle = (IntPtr)GCHandle.Alloc((object)null);
		*(int*)handleSlot = handle.ToInt32();
		return handleSlot;
	}

	/// <summary>
	/// Frees the handle stored in the slot and zeroes the slot. The slot must not be read again
	/// until AllocHandle runs.
	/// </summary>
	[DebuggerStepThrough]
	internal static void FreeHandle(f* handleSlot)
	{
		GCHandle handle = (GCHandle)new IntPtr(*(int*)handleSlot);
		handle.Free();
		*(int*)handleSlot = 0;
	}

	/// <summary>
	/// Replaces the target of the existing handle, so each call overwrites the earlier message; it
	/// allocates no new handle.
	/// </summary>
	[DebuggerStepThrough]
	internal static f* SetHandleMessage(f* handleSlot, string message)
	{
		GCHandle handle = (GCHandle)new IntPtr(*(int*)handleSlot);
		handle.Target = (object)message;
		return handleSlot;
	}

	/// <summary>
	/// Returns null if no message was set since AllocHandle.
	/// </summary>
	internal static string GetHandleMessage(f* handleSlot)
	{
		GCHandle handle = (GCHandle)new IntPtr(*(int*)handleSlot);
		return (string)handle.Target;
	}

	/// <summary>
	/// Leaves container unchanged and ignores source.
	/// </summary>
	[SpecialName]
	internal static std._Container_base_aux* AssignContainerBase(std._Container_base_aux* container, std._Container_base_aux* source)
	{
		return container;
	}

	/// <summary>
	/// Reads the message through aun from the object stored 12 bytes into the error;
	/// GetRuntimeErrorMessage uses the same offset.
	/// </summary>
	internal static sbyte* GetLogicErrorMessage(std.logic_error* error)
	{
		sbyte* message = aun((std.ag*)((byte*)error + 12));
		return message;
	}

	internal static sbyte* GetRuntimeErrorMessage(std.runtime_error* error)
	{
		sbyte* message = aun((std.ag*)((byte*)error + 12));
		return message;
	}

	/// <summary>
	/// A non-zero return from _atexit_m_appdomain means registration failed, and the process is
	/// aborted.
	/// </summary>
	internal static void _AtModuleExit_m(delegate*<void> pf)
	{
		if (_atexit_m_appdomain(pf) != 0)
		{
			abort();
		}
	}

	internal static std._Fac_node* ConstructFacetNode(std._Fac_node* node, std._Fac_node* _Nextarg, std.locale.facet* _Facptrarg)
	{
		*(std._Fac_node**)node = _Nextarg;
		*(std.locale.facet**)((byte*)node + 4) = _Facptrarg;
		return node;
	}

	/// <summary>
	/// Takes lock kind 0, then pops every node from the list head aes and frees it until the list
	/// is empty. The lock is released in the outer finally only if it was actually taken.
	/// </summary>
	internal static void _Fac_tidy_m()
	{
		std._Fac_node* node;
		int lockKind = 0;
		bool locked = false;
		RuntimeHelpers.PrepareConstrainedRegions();
		try
		{
			RuntimeHelpers.PrepareConstrainedRegions();
			try
			{
			}
			finally
			{
				// Acquired inside the finally of an empty try so that locked is set exactly when
				// aup has returned, and the outer finally releases only a lock that is held.
				aup(lockKind);
				locked = true;
			}
			while (aes != null)
			{
				node = aes;
				// The head is moved to the next node before the old head is deleted, so the list
				// never points at freed memory.
				aes = *(std._Fac_node**)aes;
				DeleteFacetNode(node, 1u);
			}
		}
		finally
		{
			if (locked)
			{
				auq(lockKind);
			}
		}
	}

	/// <summary>
	/// Runs ape on the node, then frees its memory only when bit 0 of flags is set; the pointer is
	/// returned either way.
	/// </summary>
	internal static void* DeleteFacetNode(std._Fac_node* node, uint flags)
	{
		ape(node);
		if ((flags & 1u) != 0u)
		{
			delete((void*)node);
		}
		return (void*)node;
	}

	/// <summary>
	/// Registers _Fac_tidy_m as an exit action the first time the list is empty, then pushes a new
	/// node for the facet onto the front of aes.
	/// </summary>
	internal static void RegisterFacet(std.locale.facet* facet)
	{
		// Registration happens again whenever the list is empty at call time, for example after
		// _Fac_tidy_m has emptied it.
		if (aes == null)
		{
			_AtModuleExit_m(&_Fac_tidy_m);
		}
		std._Fac_node* node = (std._Fac_node*)@new(8u);
		bool constructed = false;
		std._Fac_node* result = null;
		try
		{
			if (node != null)
			{
				result = ConstructFacetNode(node, aes, facet);
			}
			else
			{
				result = null;
			}
			constructed = true;
		}
		finally
		{
			// If construction threw, constructed is still false and the raw block is freed here,
			// so it does not leak.
			if (!constructed)
			{
				delete((void*)node);
			}
		}
		aes = result;
	}

	/// <summary>
	/// Returns target unchanged; source is not read.
	/// </summary>
	[SpecialName]
	internal static std.bb* AssignStdObject(std.bb* target, std.bb* source)
	{
		return target;
	}

	/// <summary>
	/// Boxes the GCHandle rebuilt from lockHandle, or returns null when no handle is stored.
	/// </summary>
	[DebuggerStepThrough]
	internal static ValueType GetLockHandleValue()
	{
		if (lockHandle != null)
		{
			IntPtr handle = new IntPtr(lockHandle);
			return (ValueType)GCHandle.FromIntPtr(handle);
		}
		return null;
	}

	/// <summary>
	/// Clears the stored handle before passing the new object to apl.
	/// </summary>
	[DebuggerStepThrough]
	internal static void SetLockObject(object value)
	{
		lockHandle = null;
		apl(value);
	}

	/// <summary>
	/// Uses apm() as the test: a null result means no lock exists yet.
	/// </summary>
	[DebuggerStepThrough]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool IsLockInitialized()
	{
		int num;
		if (apm() == null)
		{
			num = 0;
		}
		else
		{
			num = 1;
		}
		return (byte)num != 0;
	}

	/// <summary>
	/// The first reference creates a fresh lock object and resets the count to zero, so the
	/// increment below leaves it at 1. Later calls only raise the count.
	/// </summary>
	[DebuggerStepThrough]
	internal static void AcquireLockReference()
	{
		if (!IsLockInitialized())
		{
			object lockObject = new object();
			lockHandle = null;
			apl(lockObject);
			lockCount = 0;
		}
		lockCount++;
	}

	/// <summary>
	/// Each call must match one AcquireLockReference. At zero, apn is called.
	/// </summary>
	[DebuggerStepThrough]
	internal static void ReleaseLockReference()
	{
		lockCount--;
		if (lockCount == 0)
		{
			apn();
		}
	}

	/// <summary>
	/// Calls Monitor.Enter directly, so the lock must already exist; Monitor.Enter throws on a null
	/// object.
	/// </summary>
	[DebuggerStepThrough]
	internal static void EnterLock()
	{
		Monitor.Enter(apm());
	}

	[DebuggerStepThrough]
	internal static void ExitLock()
	{
		Monitor.Exit(apm());
	}

	/// <summary>
	/// Enters only when the lock exists and reports whether it did. The caller should pass the
	/// result to its exit call.
	/// </summary>
	[DebuggerStepThrough]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool TryEnterLock()
	{
		bool entered = false;
		if (IsLockInitialized())
		{
			Monitor.Enter(apm());
			entered = true;
		}
		return entered;
	}

	[DebuggerStepThrough]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool TryExitLock()
	{
		bool exited = false;
		if (IsLockInitialized())
		{
			Monitor.Exit(apm());
			exited = true;
		}
		return exited;
	}

	/// <summary>
	/// Takes one lock reference and returns whether a lock object now exists.
	/// </summary>
	[DebuggerStepThrough]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool InitializeLock()
	{
		AcquireLockReference();
		return IsLockInitialized();
	}

	/// <summary>
	/// Same steps as ReleaseLockReference, which pairs with InitializeLock.
	/// </summary>
	[DebuggerStepThrough]
	internal static void ReleaseLock()
	{
		lockCount--;
		if (lockCount == 0)
		{
			apn();
		}
	}

	/// <summary>
	/// Allocates 128 bytes, which hold 32 four-byte entries, for the module exit list. It stores
	/// the encoded start pointer in both agf and agg, meaning the list is empty, and sets the
	/// capacity age to 32. Returns 1 only when the lock is available, otherwise 0.
	/// </summary>
	[DebuggerStepThrough]
	internal static int _initatexit_m()
	{
		bool lockSucceeded = true;
		int result = 0;
		if (InitializeLock() == lockSucceeded)
		{
			IntPtr block = Marshal.AllocHGlobal(128);
			agf = (delegate*<void>*)_encode_pointer(block.ToPointer());
			agg = agf;
			age = 32u;
			result = 1;
		}
		return result;
	}

	/// <summary>
	/// Does the same for the per-domain list fields, but returns 1 even when the lock test fails
	/// and the list is not allocated.
	/// </summary>
	[DebuggerStepThrough]
	internal static int _initatexit_app_domain()
	{
		bool lockSucceeded = true;
		if (InitializeLock() == lockSucceeded)
		{
			IntPtr block = Marshal.AllocHGlobal(128);
			__onexitbegin_app_domain = (delegate*<void>*)_encode_pointer(block.ToPointer());
			__onexitend_app_domain = __onexitbegin_app_domain;
			__exit_list_size_app_domain = 32u;
		}
		return 1;
	}

	[DebuggerStepThrough]
	internal static ModuleHandle GetThisModuleHandle()
	{
		return typeof(c.ThisModule).Module.ModuleHandle;
	}

	/// <summary>
	/// Treats the numeric value of methodToken as a metadata method token in this module. It
	/// resolves the token to a runtime method handle and returns that method's native entry point.
	/// </summary>
	[DebuggerStepThrough]
	internal static delegate*<void*> ResolveMethodPointer(delegate*<void*> methodToken)
	{
		ModuleHandle module = GetThisModuleHandle();
		RuntimeMethodHandle method = module.ResolveMethodHandle((int)(void*)methodToken);
		IntPtr pointer = method.GetFunctionPointer();
		return (delegate*<void*>)pointer.ToPointer();
	}

	/// <summary>
	/// One specific HRESULT value is raised as an MFC memory exception; every other value is raised
	/// as an OLE exception carrying the code.
	/// </summary>
	internal static void ThrowForHResult(int hr)
	{
		if (hr == -2147024882)
		{
			AfxThrowMemoryException();
		}
		else
		{
			AfxThrowOleException(hr);
		}
	}

	/// <summary>
	/// Passes the first int of lp, the interface pointer, to arw together with the target.
	/// </summary>
	[SpecialName]
	internal static ATL.du* AssignComPtr(ATL.du* comPtr, ATL.du* lp)
	{
		arw((ATL.ez*)comPtr, *(int*)lp);
		return comPtr;
	}

	[SpecialName]
	internal static ATL.dv* AssignComQIPtr(ATL.dv* comPtr, ATL.dv* lp)
	{
		AssignComPtrBase((ATL.dw*)comPtr, *(IUnknown**)lp);
		return comPtr;
	}

	internal static void ReleaseComPtrBase(ATL.dw* comPtr)
	{
		arz((ATL.fa*)comPtr);
	}

	/// <summary>
	/// CopyBstr writes the copy straight into bstr's pointer. A non-null source with a null result
	/// means the allocation failed, and this is reported through ThrowForHResult.
	/// </summary>
	[SpecialName]
	internal static ATL.CComBSTR* AssignBstr(ATL.CComBSTR* bstr, ATL.CComBSTR* src)
	{
		*(char**)bstr = CopyBstr(src);
		if (!IsBstrNull(src) && IsBstrNull(bstr))
		{
			ThrowForHResult(-2147024882);
		}
		ATL.CComBSTR* result = bstr;
		return result;
	}

	/// <summary>
	/// A null source gives null. Otherwise SysAllocStringByteLen copies exactly SysStringByteLen
	/// bytes, so embedded nulls and odd byte lengths are kept.
	/// </summary>
	internal static char* CopyBstr(ATL.CComBSTR* bstr)
	{
		char* copy;
		if (IsBstrNull(bstr))
		{
			copy = null;
		}
		else if (*(char**)bstr != null)
		{
			copy = SysAllocStringByteLen((sbyte*)*(char**)bstr, SysStringByteLen(*(char**)bstr));
		}
		else
		{
			copy = SysAllocStringByteLen(null, 0u);
		}
		return copy;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool IsBstrNull(ATL.CComBSTR* bstr)
	{
		int num;
		if (*(char**)bstr == null)
		{
			num = 1;
		}
		else
		{
			num = 0;
		}
		bool result = num != 0;
		return result;
	}

	/// <summary>
	/// Zeroes the type field first so VariantCopy sees an empty destination and does not clear
	/// leftover contents.
	/// </summary>
	[SpecialName]
	internal static ATL.CComVariant* AssignVariant(ATL.CComVariant* variant, ATL.CComVariant* varSrc)
	{
		*(short*)variant = 0;
		InternalCopyVariant(variant, (tagVARIANT*)varSrc);
		return variant;
	}

	internal static int CopyVariant(ATL.CComVariant* variant, tagVARIANT* pSrc)
	{
		int hr = VariantCopy((tagVARIANT*)variant, pSrc);
		return hr;
	}

	/// <summary>
	/// On a negative HRESULT it stores type 10 and the HRESULT at offset 8 in the destination
	/// before throwing, so the variant holds the error code instead of partial data.
	/// </summary>
	internal static void InternalCopyVariant(ATL.CComVariant* variant, tagVARIANT* pSrc)
	{
		int hr = CopyVariant(variant, pSrc);
		if (hr < 0)
		{
			*(short*)variant = 10;
			*(int*)((byte*)variant + 8) = hr;
			ThrowForHResult(hr);
		}
	}

	/// <summary>
	/// Copies the 64-bit span value.
	/// </summary>
	[SpecialName]
	internal static ATL.CFileTimeSpan* AssignFileTimeSpan(ATL.CFileTimeSpan* timeSpan, ATL.CFileTimeSpan* span)
	{
		*(long*)timeSpan = *(long*)span;
		return timeSpan;
	}

	/// <summary>
	/// Always returns 0.
	/// </summary>
	internal static int _AfxInitManaged()
	{
		int result = 0;
		return result;
	}

	/// <summary>
	/// Only runs aut on the member 20 bytes into the archive; arSrc is not read.
	/// </summary>
	[SpecialName]
	internal static CArchive* AssignArchive(CArchive* archive, CArchive* arSrc)
	{
		aut((ATL.ea*)((byte*)archive + 20));
		return archive;
	}

	[SpecialName]
	internal static CDumpContext* AssignDumpContext(CDumpContext* dumpContext, CDumpContext* dcSrc)
	{
		return dumpContext;
	}

	/// <summary>
	/// Copies the raw pointer and then calls asc on the target, which the name ties to adding a
	/// reference; ReleasePointer pairs with it through asd.
	/// </summary>
	[SpecialName]
	internal static ex* AssignWrappedPointer(ex* target, ex* cp)
	{
		CopyAndAddRef((fh*)target, (fh*)cp);
		return target;
	}

	internal static ATL.dw* AssignComPtrBase(ATL.dw* comPtr, IUnknown* lp)
	{
		asb((ATL.fa*)comPtr, lp);
		return comPtr;
	}

	[SpecialName]
	internal static fh* CopyAndAddRef(fh* target, fh* cp)
	{
		*(int*)target = *(int*)cp;
		asc(target);
		return target;
	}

	internal static void ReleasePointer(fh* target)
	{
		asd(target);
	}

	/// <summary>
	/// Default construction leaves the four coordinates as they are; use the five-argument overload
	/// to set them.
	/// </summary>
	internal static CRect* ConstructRect(CRect* rect)
	{
		return rect;
	}

	/// <summary>
	/// Right (offset 8) minus left (offset 0): rect (10, 20, 110, 70) gives width 100 and height
	/// 50. The result is negative when right is less than left.
	/// </summary>
	internal static int RectWidth(CRect* rect)
	{
		int width = *(int*)((byte*)rect + 8) - *(int*)rect;
		return width;
	}

	/// <summary>
	/// Bottom (offset 12) minus top (offset 4).
	/// </summary>
	internal static int RectHeight(CRect* rect)
	{
		int height = *(int*)((byte*)rect + 12) - *(int*)((byte*)rect + 4);
		return height;
	}

	[SpecialName]
	internal static D3DXFLOAT16* AssignFloat16(D3DXFLOAT16* value, D3DXFLOAT16* source)
	{
		*(ushort*)value = *(ushort*)source;
		return value;
	}

	/// <summary>
	/// Runs the destructor, frees the memory only when bit 0 of flags is set, and returns the
	/// pointer either way.
	/// </summary>
	internal static void* DeleteNativeDDraw(NativeDDraw* draw, uint flags)
	{
		DestroyNativeDDraw(draw);
		if ((flags & 1u) != 0u)
		{
			delete((void*)draw);
		}
		void* result = (void*)draw;
		return result;
	}

	/// <summary>
	/// Layout is left, top, right, bottom at offsets 0, 4, 8 and 12, the same as tagRECT, which
	/// lets RectToTagRect and OffsetRectBy reinterpret the pointer.
	/// </summary>
	internal static CRect* ConstructRect(CRect* rect, int l, int t, int r, int b)
	{
		*(int*)rect = l;
		*(int*)((byte*)rect + 4) = t;
		*(int*)((byte*)rect + 8) = r;
		*(int*)((byte*)rect + 12) = b;
		return rect;
	}

	internal static tagRECT* RectToTagRect(CRect* rect)
	{
		tagRECT* result = (tagRECT*)rect;
		return result;
	}

	internal static void OffsetRectBy(CRect* rect, int x, int y)
	{
		OffsetRect((tagRECT*)rect, x, y);
	}

	/// <summary>
	/// Splits the 32-bit value into bytes: bits 16–23 go to offset 0, 8–15 to offset 4, 0–7 to
	/// offset 8 and 24–31 to offset 12. Each byte is scaled by about 1/255. A byte of 255 gives
	/// about 1.0, and 128 gives about 0.502.
	/// </summary>
	internal static D3DXCOLOR* ConstructColorFromArgb(D3DXCOLOR* color, uint argb)
	{
		float inverse = 0.003921569f;
		*(float*)color = (float)((double)inverse * (double)(float)(byte)(argb >> 16));
		*(float*)((byte*)color + 4) = (float)((double)inverse * (double)(float)(byte)(argb >> 8));
		*(float*)((byte*)color + 8) = (float)((double)inverse * (double)(float)(byte)argb);
		*(float*)((byte*)color + 12) = (float)((double)inverse * (double)(float)(byte)(argb >> 24));
		return color;
	}

	/// <summary>
	/// The auto pointer owns the block at offset 0. DestroyAutoPtr frees it and ReleaseAutoPtr
	/// hands it over.
	/// </summary>
	internal static std.rk* ConstructAutoPtr(std.rk* autoPtr, sbyte* _Ptr)
	{
		*(sbyte**)autoPtr = _Ptr;
		return autoPtr;
	}

	internal static void DestroyAutoPtr(std.rk* autoPtr)
	{
		delete(*(void**)autoPtr);
	}

	internal static sbyte* GetAutoPtr(std.rk* autoPtr)
	{
		sbyte* pointer = *(sbyte**)autoPtr;
		return pointer;
	}

	/// <summary>
	/// Nulls the stored pointer after reading it, so a later DestroyAutoPtr frees null and the
	/// caller now owns the block.
	/// </summary>
	internal static sbyte* ReleaseAutoPtr(std.rk* autoPtr)
	{
		sbyte* pointer = *(sbyte**)autoPtr;
		*(sbyte**)autoPtr = null;
		return pointer;
	}

	/// <summary>
	/// Leaves the vector's components as they are.
	/// </summary>
	internal static D3DXVECTOR2* ConstructVector2(D3DXVECTOR2* vector)
	{
		return vector;
	}

	/// <summary>
	/// Each channel is clamped to the range 0 to 1, multiplied by 255 and rounded half up by adding
	/// 0.5 before truncating. For example, 0.50196 becomes 128.5, which truncates to 128, so a byte
	/// from ConstructColorFromArgb comes back unchanged. The channels are packed as alpha, red,
	/// green, blue from high byte to low.
	/// </summary>
	internal static uint ColorToArgb(D3DXCOLOR* color)
	{
		uint red;
		float redValue = *(float*)color;
		if (redValue >= 1d)
		{
			red = 255u;
		}
		else if (redValue <= 0d)
		{
			red = 0u;
		}
		else
		{
			red = (uint)(redValue * 255d + 0.5);
		}
		uint green;
		float greenValue = *(float*)((byte*)color + 4);
		if (greenValue >= 1d)
		{
			green = 255u;
		}
		else if (greenValue <= 0d)
		{
			green = 0u;
		}
		else
		{
			green = (uint)(greenValue * 255d + 0.5);
		}
		uint blue;
		float blueValue = *(float*)((byte*)color + 8);
		if (blueValue >= 1d)
		{
			blue = 255u;
		}
		else if (blueValue <= 0d)
		{
			blue = 0u;
		}
		else
		{
			blue = (uint)(blueValue * 255d + 0.5);
		}
		uint alpha;
		float alphaValue = *(float*)((byte*)color + 12);
		if (alphaValue >= 1d)
		{
			alpha = 255u;
		}
		else if (alphaValue <= 0d)
		{
			alpha = 0u;
		}
		else
		{
			alpha = (uint)(alphaValue * 255d + 0.5);
		}
		return alpha << 24 | red << 16 | green << 8 | blue;
	}

	/// <summary>
	/// Runs the default rectangle constructor on the CRect at offset 8, sets the byte at offset 0
	/// to 1 and zeroes the listed fields. Other bytes are not touched.
	/// </summary>
	internal static NativeD3DDraw* ConstructNativeD3DDraw(NativeD3DDraw* draw)
	{
		ConstructRect((CRect*)((byte*)draw + 8));
		*(sbyte*)draw = 1;
		*(sbyte*)((byte*)draw + 48) = 0;
		*(int*)((byte*)draw + 52) = 0;
		*(int*)((byte*)draw + 112) = 0;
		*(int*)((byte*)draw + 424) = 0;
		*(int*)((byte*)draw + 460) = 0;
		*(int*)((byte*)draw + 464) = 0;
		return draw;
	}

	internal static void DestroyNativeD3DDraw(NativeD3DDraw* draw)
	{
		asx(draw);
	}

	/// <summary>
	/// Always returns 0; the argument is not read.
	/// </summary>
	internal static int GetDefaultOffset(NativeD3DDraw* draw)
	{
		int result = 0;
		return result;
	}

	/// <summary>
	/// Sets the leading byte to 1 and zeroes the six ints at offsets 4 to 24.
	/// </summary>
	internal static NativeDDraw* ConstructNativeDDraw(NativeDDraw* draw)
	{
		*(sbyte*)draw = 1;
		*(int*)((byte*)draw + 4) = 0;
		*(int*)((byte*)draw + 8) = 0;
		*(int*)((byte*)draw + 12) = 0;
		*(int*)((byte*)draw + 16) = 0;
		*(int*)((byte*)draw + 20) = 0;
		*(int*)((byte*)draw + 24) = 0;
		return draw;
	}

	internal static void DestroyNativeDDraw(NativeDDraw* draw)
	{
		atl(draw);
	}

	/// <summary>
	/// Stops at the first failing step. A zero int at offset 12 fails before any call. Then atn
	/// runs, then ato with the ints at offsets 152 and 148, then atp with the int at offset 44
	/// passed twice. Returns true only if all succeed.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool PrepareSurfaces(NativeDDraw* draw)
	{
		bool result;
		if (*(int*)((byte*)draw + 12) == 0)
		{
			result = false;
		}
		else if (!atn(draw))
		{
			result = false;
		}
		else if (!ato(draw, *(int*)((byte*)draw + 152), *(int*)((byte*)draw + 148)))
		{
			result = false;
		}
		else if (!atp(draw, *(int*)((byte*)draw + 44), *(int*)((byte*)draw + 44)))
		{
			result = false;
		}
		else
		{
			result = true;
		}
		return result;
	}

	/// <summary>
	/// Draws the string four times, shifted one pixel diagonally each way in colour 16777215, then
	/// once in colour 16711680 at the exact position. The result is an outline around the centre
	/// text. Background mode 1 is set before drawing.
	/// </summary>
	internal static void DrawOutlinedText(NativeDDraw* draw, HDC__* hdc, char* msg, int x, int y)
	{
		SetBkColor(hdc, 16711680u);
		SetBkMode(hdc, 1);
		SetTextColor(hdc, 16777215u);
		TextOutW(hdc, x - 1, y - 1, msg, lstrlenW(msg));
		TextOutW(hdc, x + 1, y - 1, msg, lstrlenW(msg));
		TextOutW(hdc, x - 1, y + 1, msg, lstrlenW(msg));
		TextOutW(hdc, x + 1, y + 1, msg, lstrlenW(msg));
		SetTextColor(hdc, 16711680u);
		TextOutW(hdc, x, y, msg, lstrlenW(msg));
	}

	/// <summary>
	/// Zeroes all 32 bytes, so the buffer pointer at offset 0 starts as null.
	/// </summary>
	internal static NativeH264StreamParser.ParseContext* ConstructParseContext(NativeH264StreamParser.ParseContext* context)
	{
		memset((void*)context, 0, 32u);
		return context;
	}

	/// <summary>
	/// The buffer is freed only when non-null and the pointer is nulled, so a second call does
	/// nothing.
	/// </summary>
	internal static void FreeParseContext(NativeH264StreamParser.ParseContext* context)
	{
		if (*(void**)context != null)
		{
			av_free(*(void**)context);
			*(void**)context = null;
		}
	}

	/// <summary>
	/// The parser's first bytes are its parse context, so its pointer is reinterpreted directly.
	/// </summary>
	internal static void DestroyStreamParser(NativeH264StreamParser* parser)
	{
		FreeParseContext((NativeH264StreamParser.ParseContext*)parser);
	}

	/// <summary>
	/// Recognises H.264 Annex B start codes of four bytes (00 00 00 01) or three bytes (00 00 01);
	/// the following byte's low five bits are the NAL unit type. Slice types 1, 2 and 5 whose first
	/// payload bit is set, which in H.264 means first_mb_in_slice is zero, set the context ints at
	/// 16 and 20 to -1 and 0 and return buf_size. Types 6, 7 and 8 also return buf_size. Anything
	/// else, or a buffer shorter than 5 bytes, returns -100.
	/// </summary>
	internal static int ParseStream(NativeH264StreamParser* parser, NativeH264StreamParser.ParseContext* pc, void* streamBuf, int buf_size)
	{
		byte* data = (byte*)streamBuf;
		if (buf_size >= 5)
		{
			if (*data == 0 && *(data + 1) == 0 && *(data + 2) == 0 && *(data + 3) == 1)
			{
				if ((*(data + 4) & 31) == 1 || (*(data + 4) & 31) == 2 || (*(data + 4) & 31) == 5)
				{
					// Only the four-byte branch checks buf_size > 5 before reading data[5]. In the
					// three-byte branch data[4] is covered by the earlier buf_size >= 5 test.
					if (buf_size > 5 && (*(data + 5) & 128) != 0)
					{
						*(int*)((byte*)pc + 16) = -1;
						*(int*)((byte*)pc + 20) = 0;
						return buf_size;
					}
				}
				else if ((*(data + 4) & 31) == 6 || (*(data + 4) & 31) == 7 || (*(data + 4) & 31) == 8)
				{
					return buf_size;
				}
			}
			else if (*data == 0 && *(data + 1) == 0 && *(data + 2) == 1)
			{
				if ((*(data + 3) & 31) == 1 || (*(data + 3) & 31) == 2 || (*(data + 3) & 31) == 5)
				{
					if ((*(data + 4) & 128) != 0)
					{
						*(int*)((byte*)pc + 16) = -1;
						*(int*)((byte*)pc + 20) = 0;
						return buf_size;
					}
				}
				else if ((*(data + 3) & 31) == 6 || (*(data + 3) & 31) == 7 || (*(data + 3) & 31) == 8)
				{
					return buf_size;
				}
			}
		}
		return -100;
	}

	/// <summary>
	/// Clears the 32-byte context and the int at offset 32, which TakeFrame uses as its ready flag.
	/// </summary>
	internal static void ResetStreamParser(NativeH264StreamParser* parser)
	{
		memset((void*)parser, 0, 32u);
		*(int*)((byte*)parser + 32) = 0;
	}

	/// <summary>
	/// When the int at offset 32 is non-zero, it hands out the buffer pointer at offset 0 and the
	/// length at offset 28, then zeroes the stored length. The flag itself is left set and
	/// returned. For example, with flag 1 and length 4096 the caller gets the buffer and 4096, and
	/// the stored length becomes 0.
	/// </summary>
	internal static int TakeFrame(NativeH264StreamParser* parser, byte** buf, int* buflen)
	{
		if (*(int*)((byte*)parser + 32) != 0)
		{
			*buf = *(byte**)parser;
			*buflen = *(int*)((byte*)parser + 28);
			*(int*)((byte*)parser + 28) = 0;
		}
		int result = *(int*)((byte*)parser + 32);
		return result;
	}

	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void* _getFiberPtrId();

	/// <summary>
	/// The remaining declarations bind the native runtime, COM, Direct3D, GDI and codec entry
	/// points that the helpers above call.
	/// </summary>
	[System.Runtime.InteropServices.DllImport("msvcrt.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void _amsg_exit(int p0);

	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void __security_init_cookie();

	[System.Runtime.InteropServices.DllImport("kernel32.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void Sleep(uint p0);

	/// <summary>
	/// Two overloads of auf: InitializeModule uses the one with an exception, passing null when the
	/// thrown object was not a System.Exception.
	/// </summary>
	[System.Runtime.InteropServices.DllImport("msvcm90.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void auf(string p0, System.Exception p1);

	[System.Runtime.InteropServices.DllImport("msvcm90.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void auf(string p0);

	[System.Runtime.InteropServices.DllImport("msvcm90.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void aug();

	[System.Runtime.InteropServices.DllImport("msvcm90.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void auh(System.Exception p0, System.Exception p1);

	[System.Runtime.InteropServices.DllImport("msvcm90.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void aui(System.EventHandler p0);

	[System.Runtime.InteropServices.DllImport("msvcrt.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void _cexit();

	[System.Runtime.InteropServices.DllImport("msvcrt.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void terminate();

	[System.Runtime.InteropServices.DllImport("msvcm90.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.ThisCall)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern std.locale.facet* auk(std.locale.facet* p0);

	[System.Runtime.InteropServices.DllImport("msvcm90.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.ThisCall)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern std.ag* aul(std.ag* p0, std.ag* p1);

	[System.Runtime.InteropServices.DllImport("msvcm90.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.ThisCall)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void aum(std.ag* p0);

	[System.Runtime.InteropServices.DllImport("msvcm90.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.ThisCall)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern sbyte* aun(std.ag* p0);

	/// <summary>
	/// Bound to the C runtime's malloc, so a failed allocation returns null instead of throwing;
	/// RegisterFacet checks for that.
	/// </summary>
	[System.Runtime.InteropServices.DllImport("msvcrt.dll", EntryPoint = "malloc", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void* @new(uint p0);

	/// <summary>
	/// Bound to the C runtime's free, which does nothing for a null pointer.
	/// </summary>
	[System.Runtime.InteropServices.DllImport("msvcrt.dll", EntryPoint = "free", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void delete(void* p0);

	[System.Runtime.InteropServices.DllImport("msvcm90.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void auo(void* p0);

	[System.Runtime.InteropServices.DllImport("msvcm90.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void aup(int p0);

	[System.Runtime.InteropServices.DllImport("msvcm90.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void auq(int p0);

	[System.Runtime.InteropServices.DllImport("msvcm90.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.ThisCall)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern std.exception* aur(std.exception* p0, std.exception* p1);

	[System.Runtime.InteropServices.DllImport("msvcm90.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.ThisCall)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void aus(std.exception* p0);

	[System.Runtime.InteropServices.DllImport("msvcrt.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void abort();

	/// <summary>
	/// Used to encode the exit-list pointers before they are stored in the static fields.
	/// </summary>
	[System.Runtime.InteropServices.DllImport("msvcrt.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void* _encode_pointer(void* p0);

	[System.Runtime.InteropServices.DllImport("msvcrt.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void* _decode_pointer(void* p0);

	[System.Runtime.InteropServices.DllImport("msvcrt.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void* _encoded_null();

	[System.Runtime.InteropServices.DllImport("msvcrt.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern int __FrameUnwindFilter(_EXCEPTION_POINTERS* p0);

	[System.Runtime.InteropServices.DllImport("msvcm90.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.ThisCall)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern ATL.ea* aut(ATL.ea* p0);

	[System.Runtime.InteropServices.DllImport("msvcm90.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.ThisCall)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void auu(ATL.ea* p0);

	/// <summary>
	/// Returns the byte length of a BSTR; CopyBstr passes it to SysAllocStringByteLen.
	/// </summary>
	[System.Runtime.InteropServices.DllImport("oleaut32.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern uint SysStringByteLen(char* p0);

	[System.Runtime.InteropServices.DllImport("mfc90u.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void AfxThrowOleException(int p0);

	[System.Runtime.InteropServices.DllImport("mfc90u.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void AfxThrowMemoryException();

	[System.Runtime.InteropServices.DllImport("oleaut32.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern char* SysAllocStringByteLen(sbyte* p0, uint p1);

	[System.Runtime.InteropServices.DllImport("oleaut32.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)]
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern int VariantCopy(tagVARIANT* p0, tagVARIANT* p1);

	/// <summary>
	/// Frees memory from the codec library's allocator; FreeParseContext uses it for the parse
	/// buffer.
	/// </summary>
	[System.Runtime.InteropServices.DllImport("avutil.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void av_free(void* p0);

	[System.Runtime.InteropServices.DllImport("avutil.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void* av_fast_realloc(void* p0, uint* p1, uint p2);

	[System.Runtime.InteropServices.DllImport("avcodec.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void avcodec_register_all();

	[System.Runtime.InteropServices.DllImport("avcodec.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern int avcodec_close(AVCodecContext* p0);

	[System.Runtime.InteropServices.DllImport("avutil.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void* av_malloc(uint p0);

	[System.Runtime.InteropServices.DllImport("avcodec.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern int avpicture_fill(AVPicture* p0, byte* p1, PixelFormat p2, int p3, int p4);

	[System.Runtime.InteropServices.DllImport("avcodec.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void avpicture_free(AVPicture* p0);

	[System.Runtime.InteropServices.DllImport("avcodec.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern AVCodecContext* avcodec_alloc_context3(AVCodec* p0);

	[System.Runtime.InteropServices.DllImport("avcodec.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern int avcodec_open(AVCodecContext* p0, AVCodec* p1);

	[System.Runtime.InteropServices.DllImport("avcodec.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern int avcodec_decode_video2(AVCodecContext* p0, AVFrame* p1, int* p2, AVPacket* p3);

	[System.Runtime.InteropServices.DllImport("avcodec.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern AVCodec* avcodec_find_decoder(CodecID p0);

	[System.Runtime.InteropServices.DllImport("avcodec.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern int avpicture_get_size(PixelFormat p0, int p1, int p2);

	[System.Runtime.InteropServices.DllImport("swscale.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern int sws_scale(SwsContext* p0, byte** p1, int* p2, int p3, int p4, byte** p5, int* p6);

	[System.Runtime.InteropServices.DllImport("swscale.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void sws_freeContext(SwsContext* p0);

	[System.Runtime.InteropServices.DllImport("avcodec.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern AVFrame* avcodec_alloc_frame();

	[System.Runtime.InteropServices.DllImport("swscale.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern SwsContext* sws_getContext(int p0, int p1, PixelFormat p2, int p3, int p4, PixelFormat p5, int p6, SwsFilter* p7, SwsFilter* p8, double* p9);

	[System.Runtime.InteropServices.DllImport("avcodec.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void av_free_packet(AVPacket* p0);

	[System.Runtime.InteropServices.DllImport("avcodec.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void av_init_packet(AVPacket* p0);

	[System.Runtime.InteropServices.DllImport("msvcm90.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.ThisCall)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern std.ag* auv(std.ag* p0, sbyte* p1);

	[System.Runtime.InteropServices.DllImport("msvcm90.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.ThisCall)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern std.nt* auw(std.nt* p0);

	[System.Runtime.InteropServices.DllImport("msvcm90.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.ThisCall)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void aux(std.nt* p0);

	[System.Runtime.InteropServices.DllImport("msvcm90.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.ThisCall)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern std.nt* auy(std.nt* p0, char* p1);

	[System.Runtime.InteropServices.DllImport("msvcm90.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.ThisCall)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern char* auz(std.nt* p0);

	[System.Runtime.InteropServices.DllImport("avcodec.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.ThisCall)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern std.pd* ava(std.pd* p0, std.pd* p1);

	[System.Runtime.InteropServices.DllImport("user32.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern int GetWindowRect(HWND__* p0, tagRECT* p1);

	[System.Runtime.InteropServices.DllImport("avcodec.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.ThisCall)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern sbyte* avb(std.exception* p0);

	[System.Runtime.InteropServices.DllImport("user32.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern int OffsetRect(tagRECT* p0, int p1, int p2);

	[System.Runtime.InteropServices.DllImport("kernel32.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern int WideCharToMultiByte(uint p0, uint p1, char* p2, int p3, sbyte* p4, int p5, sbyte* p6, int* p7);

	[System.Runtime.InteropServices.DllImport("avcodec.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void* avc(uint p0);

	[System.Runtime.InteropServices.DllImport("msvcrt.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern int __CxxQueryExceptionSize();

	[System.Runtime.InteropServices.DllImport("msvcrt.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern int __CxxDetectRethrow(void* p0);

	[System.Runtime.InteropServices.DllImport("d3d9.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern IDirect3D9* Direct3DCreate9(uint p0);

	[System.Runtime.InteropServices.DllImport("msvcrt.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void __CxxUnregisterExceptionObject(void* p0, int p1);

	[System.Runtime.InteropServices.DllImport("user32.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern int GetClientRect(HWND__* p0, tagRECT* p1);

	[System.Runtime.InteropServices.DllImport("msvcrt.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern int __CxxExceptionFilter(void* p0, void* p1, int p2, void* p3);

	/// <summary>
	/// FFmpeg calls are declared with the Cdecl convention, and the Win32 GDI and user32 calls with
	/// StdCall.
	/// </summary>
	[System.Runtime.InteropServices.DllImport("msvcrt.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void* memset(void* p0, int p1, uint p2);

	[System.Runtime.InteropServices.DllImport("msvcrt.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern int __CxxRegisterExceptionObject(void* p0, void* p1);

	[System.Runtime.InteropServices.DllImport("d3dx9_43.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern int D3DXCreateLine(IDirect3DDevice9* p0, ID3DXLine** p1);

	[System.Runtime.InteropServices.DllImport("d3dx9_43.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern int D3DXCreateFontW(IDirect3DDevice9* p0, int p1, uint p2, uint p3, uint p4, int p5, uint p6, uint p7, uint p8, uint p9, char* p10, ID3DXFont** p11);

	[System.Runtime.InteropServices.DllImport("msvcrt.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.Cdecl)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void* memcpy(void* p0, void* p1, uint p2);

	[System.Runtime.InteropServices.DllImport("gdi32.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern uint SetTextColor(HDC__* p0, uint p1);

	[System.Runtime.InteropServices.DllImport("gdi32.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern uint SetBkColor(HDC__* p0, uint p1);

	[System.Runtime.InteropServices.DllImport("gdi32.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern int SetBkMode(HDC__* p0, int p1);

	[System.Runtime.InteropServices.DllImport("gdi32.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern int DeleteObject(void* p0);

	[System.Runtime.InteropServices.DllImport("gdi32.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern void* SelectObject(HDC__* p0, void* p1);

	[System.Runtime.InteropServices.DllImport("ddraw.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern int DirectDrawCreate(_GUID* p0, IDirectDraw** p1, IUnknown* p2);

	/// <summary>
	/// Called once per TextOutW in DrawOutlinedText, so the string must be null-terminated.
	/// </summary>
	[System.Runtime.InteropServices.DllImport("kernel32.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern int lstrlenW(char* p0);

	[System.Runtime.InteropServices.DllImport("gdi32.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern int GetTextExtentPointW(HDC__* p0, char* p1, int p2, tagSIZE* p3);

	[System.Runtime.InteropServices.DllImport("gdi32.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern HFONT__* CreateFontW(int p0, int p1, int p2, int p3, int p4, uint p5, uint p6, uint p7, uint p8, uint p9, uint p10, uint p11, uint p12, char* p13);

	/// <summary>
	/// Takes an explicit character count, supplied by lstrlenW in DrawOutlinedText.
	/// </summary>
	[System.Runtime.InteropServices.DllImport("gdi32.dll", SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)][System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)][System.Security.SuppressUnmanagedCodeSecurity()]
	public static extern int TextOutW(HDC__* p0, int p1, int p2, char* p3, int p4);
}
