// Stand-in: the native half of 010_libWave (a decompiled C++/CLI assembly). The winmm types are laid out
// as winmm.h declares them (stubs/native/winmm.c takes the same layout); the device handles and the
// C runtime start-up types are opaque, enough for Module1 and the managed classes to compile.
internal struct HWAVEIN__ { }
internal struct HWAVEOUT__ { }
internal struct _EXCEPTION_POINTERS { }
internal struct f { }

internal unsafe struct wavehdr_tag
{
    public byte* lpData;
    public uint dwBufferLength;
    public uint dwBytesRecorded;
    public nint dwUser;
    public uint dwFlags;
    public uint dwLoops;
    public wavehdr_tag* lpNext;
    public nint reserved;
}

[System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack = 2)]
internal struct tWAVEFORMATEX
{
    public ushort wFormatTag;
    public ushort nChannels;
    public uint nSamplesPerSec;
    public uint nAvgBytesPerSec;
    public ushort nBlockAlign;
    public ushort wBitsPerSample;
    public ushort cbSize;
}

// The C runtime start-up's own types (<CrtImplementationDetails>).
namespace b
{
    internal struct LanguageSupport { }
    internal class ThisModule { }
    internal static class Progress { internal enum State { NotStarted, Started, Completed } }
}
