// Stand-in: the C runtime start-up half of 010_libWave's Module1 (a decompiled C++/CLI assembly): its
// globals and helpers are outside code that no job runs, declared here only so Module1 compiles.
// waveInReset/waveOutReset are the two winmm calls that closing a device with buffers still queued
// needs (stubs/native/winmm.c).
using System.Runtime.InteropServices;

internal enum __enative_startup_state { __uninitialized, __initializing, __initialized }

internal partial class Module1
{
    internal static uint __native_dllmain_reason = uint.MaxValue;
    internal static uint __native_vcclrit_reason = uint.MaxValue;
    internal static __enative_startup_state __native_startup_state;
    internal static bool au, av, aw, bf;
    internal static int ax;
    internal static uint bj;
    internal unsafe static delegate*<void>* bk, bl;

    [DllImport("msvcm90.dll")] internal static extern bool ci();
    [DllImport("msvcm90.dll")] internal static extern bool cj();
    [DllImport("msvcm90.dll")] internal static extern void cm();
    [DllImport("msvcm90.dll")] internal unsafe static extern void da(b.LanguageSupport* e);
    [DllImport("msvcm90.dll")] internal static extern void dd();
    [DllImport("msvcm90.dll")] internal static extern void dq([MarshalAs(UnmanagedType.IUnknown)] object value);
    [DllImport("msvcm90.dll")] [return: MarshalAs(UnmanagedType.IUnknown)] internal static extern object dr();
    [DllImport("msvcm90.dll")] internal static extern void ds();
    [DllImport("msvcm90.dll")] internal static extern void _app_exit_callback();
    [DllImport("msvcm90.dll")] internal static extern void _exit_callback();

    [DllImport("winmm.dll")] internal unsafe static extern uint waveInReset(HWAVEIN__* hwi);
    [DllImport("winmm.dll")] internal unsafe static extern uint waveOutReset(HWAVEOUT__* hwo);
}
