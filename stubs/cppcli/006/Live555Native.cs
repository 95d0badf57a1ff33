// Stand-in for the native half of the C++/CLI module 006_libRTSPClient: the live555 classes and the
// C runtime start-up types that Module1 names. In the shipped DLL these were native C++; here they
// are opaque structs, enough to compile. Only MediaSubsession carries data: the stream description
// that SDPEventArgs reads, filled by CRTSPClient.Open from the RTSP stand-in (stubs/Rtsp).
using System;
using System.Runtime.InteropServices;

internal struct Medium { }
internal struct MediaSink { }
internal struct MediaSource { }
internal struct UsageEnvironment { }
internal struct BasicUsageEnvironment { }
internal struct TaskScheduler { }
internal struct BasicTaskScheduler { }
internal struct Authenticator { }
internal struct MediaSession { }
internal struct MediaSubsessionIterator { }
internal struct RTSPCustomClient { }
internal struct RTSPClient { internal struct RequestRecord { } }
internal struct HandleSlot { }
internal struct _iobuf { }
internal struct _EXCEPTION_POINTERS { }
internal struct timeval { public int tv_sec; public int tv_usec; }
internal enum __enative_startup_state { __uninitialized, __initializing, __initialized }

namespace b
{
    internal class ThisModule { }
    internal struct LanguageSupport { }
    internal static class Progress { internal enum State { NotStarted, Started, Completed } }
}

/// <summary>One stream of the session in native memory, so its address can serve as the stream id.</summary>
internal unsafe struct MediaSubsession
{
    private sbyte* _medium, _codec, _sprop, _config;
    private uint _fps, _width, _height, _frequency;

    internal sbyte* mediumName() { return _medium; }
    internal sbyte* codecName() { return _codec; }
    internal sbyte* sPropParameterSets() { return _sprop; }
    internal sbyte* fmtp_config() { return _config; }
    internal uint videoFPS() { return _fps; }
    internal uint videoWidth() { return _width; }
    internal uint videoHeight() { return _height; }
    internal uint rtpTimestampFrequency() { return _frequency; }

    internal static MediaSubsession* Create(string medium, string codec, string sprop, string config, uint fps, uint width, uint height, uint frequency)
    {
        MediaSubsession* s = (MediaSubsession*)Marshal.AllocHGlobal(sizeof(MediaSubsession));
        s->_medium = Str(medium); s->_codec = Str(codec); s->_sprop = Str(sprop); s->_config = Str(config);
        s->_fps = fps; s->_width = width; s->_height = height; s->_frequency = frequency;
        return s;
    }

    internal static void Delete(MediaSubsession* s)
    {
        Marshal.FreeHGlobal((IntPtr)s->_medium); Marshal.FreeHGlobal((IntPtr)s->_codec);
        Marshal.FreeHGlobal((IntPtr)s->_sprop); Marshal.FreeHGlobal((IntPtr)s->_config);
        Marshal.FreeHGlobal((IntPtr)s);
    }

    private static sbyte* Str(string v)
    {
        return v == null ? null : (sbyte*)Marshal.StringToHGlobalAnsi(v);
    }
}

/// <summary>
/// The C runtime start-up globals that Module1 reads, which the native half of the module held.
/// Nothing on the RTSP path runs the start-up code; these only let Module1 compile.
/// </summary>
internal unsafe partial class Module1
{
    internal static uint __native_dllmain_reason = uint.MaxValue;
    internal static uint __native_vcclrit_reason = uint.MaxValue;
    internal static __enative_startup_state __native_startup_state;
    internal static bool db, dd, de, dn;
    internal static int df;
    internal static ulong fb;
    internal static delegate*<void>* fc, fd;
    private static object _stored;

    internal static bool lt() { return false; }
    internal static bool lu() { return false; }
    internal static void lx() { }
    internal static void ml(b.LanguageSupport* p) { }
    internal static void mo() { }
    internal static void nb(object value) { _stored = value; }
    internal static object nc() { return _stored; }
    internal static void nd() { _stored = null; }
    internal static void _app_exit_callback() { }
    internal static void _exit_callback() { }
}
