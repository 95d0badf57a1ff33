// Stand-in: the native half of 013_msclr's Module1 (a decompiled C++/CLI assembly). The C runtime
// start-up globals, the ATL/COM, locale and DirectDraw helpers are outside code that no job runs:
// declared here only so Module1 compiles. The Direct3D renderer under D3DDraw (ata = draw a YUV
// frame, asz = present, asx = release) is a plain stand-in: it checks the frame and draws nothing.
using System.Runtime.InteropServices;

internal enum __enative_startup_state { __uninitialized, __initializing, __initialized }

unsafe partial class Module1
{
	internal static uint __native_dllmain_reason = uint.MaxValue;
	internal static uint __native_vcclrit_reason = uint.MaxValue;
	internal static __enative_startup_state __native_startup_state;
	internal static bool ack, acl, acm, acv;
	internal static int acn;
	internal static std._Fac_node* aes;
	internal static delegate*<void>* agf, agg;
	internal static uint age;

	[DllImport("msvcm90.dll")] internal static extern bool ang();
	[DllImport("msvcm90.dll")] internal static extern bool anh();
	[DllImport("msvcm90.dll")] internal static extern void ank();
	[DllImport("msvcm90.dll")] internal static extern void any(c.LanguageSupport* languageSupport);
	[DllImport("msvcm90.dll")] internal static extern void aob();
	[DllImport("msvcm90.dll")] internal static extern void _app_exit_callback();
	[DllImport("msvcm90.dll")] internal static extern void _exit_callback();
	[DllImport("msvcm90.dll")] internal static extern int _atexit_m_appdomain(delegate*<void> pf);
	[DllImport("msvcm90.dll")] internal static extern void ape(std._Fac_node* node);
	[DllImport("msvcm90.dll")] internal static extern void apl([MarshalAs(UnmanagedType.IUnknown)] object value);
	[DllImport("msvcm90.dll")] [return: MarshalAs(UnmanagedType.IUnknown)] internal static extern object apm();
	[DllImport("msvcm90.dll")] internal static extern void apn();
	[DllImport("msvcm90.dll")] internal static extern void arw(ATL.ez* comPtr, int lp);
	[DllImport("msvcm90.dll")] internal static extern void arz(ATL.fa* comPtr);
	[DllImport("msvcm90.dll")] internal static extern void asb(ATL.fa* comPtr, IUnknown* lp);
	[DllImport("msvcm90.dll")] internal static extern void asc(fh* target);
	[DllImport("msvcm90.dll")] internal static extern void asd(fh* target);
	[DllImport("msvcm90.dll")] internal static extern void atl(NativeDDraw* draw);
	[DllImport("msvcm90.dll")] internal static extern bool atn(NativeDDraw* draw);
	[DllImport("msvcm90.dll")] internal static extern bool ato(NativeDDraw* draw, int width, int height);
	[DllImport("msvcm90.dll")] internal static extern bool atp(NativeDDraw* draw, int width, int height);

	/// <summary>Draws one YUV 4:2:0 frame: -1 for a missing renderer or an empty frame, else 0.</summary>
	internal static int ata(NativeD3DDraw* draw, int width, int height, void* y, void* u, void* v, int strideY, int strideU, int strideV, bool p9, int p10, int p11, int p12)
	{
		if (draw == null || width <= 0 || height <= 0 || y == null || u == null || v == null || strideY < width || strideU < width / 2 || strideV < width / 2)
		{
			return -1;
		}
		return 0;
	}

	/// <summary>Presents the drawn frame.</summary>
	internal static int asz(NativeD3DDraw* draw)
	{
		return draw == null ? -1 : 0;
	}

	/// <summary>Releases the renderer's device objects; the stand-in holds none.</summary>
	internal static void asx(NativeD3DDraw* draw)
	{
	}
}
