// Stand-in: the native half of 013_msclr (a decompiled C++/CLI assembly). FFmpeg, Direct3D/DirectDraw,
// Win32, ATL/MFC, the C++ standard library and the C runtime start-up types were native code outside
// the managed part; here they are opaque structs, enough for Module1 and the managed classes to compile.
// Only NativeD3DDraw has a size: D3DDraw allocates it and Module1 writes fields up to offset 467.
using System.Runtime.InteropServices;

[StructLayout(LayoutKind.Sequential, Size = 468)] internal struct NativeD3DDraw { }
internal struct NativeDDraw { }
internal struct NativeH264StreamParser { internal struct ParseContext { } }
internal struct AVFrame { }
internal struct AVPacket { }
public struct AVPicture { }
internal struct AVCodec { }
internal struct AVCodecContext { }
internal struct SwsContext { }
internal struct SwsFilter { }
internal enum PixelFormat { }
internal enum CodecID { }
internal struct HWND__ { }
internal struct HDC__ { }
internal struct HFONT__ { }
internal struct tagRECT { }
internal struct tagSIZE { }
internal struct tagVARIANT { }
internal struct _GUID { }
internal struct _EXCEPTION_POINTERS { }
internal struct IUnknown { }
internal struct IDirectDraw { }
internal struct IDirect3D9 { }
internal struct IDirect3DDevice9 { }
internal struct ID3DXLine { }
internal struct ID3DXFont { }
internal struct D3DXCOLOR { }
internal struct D3DXFLOAT16 { }
internal struct D3DXVECTOR2 { }
internal struct CRect { }
internal struct CArchive { }
internal struct CDumpContext { }
internal struct f { }
internal struct ex { }
internal struct fh { }

namespace ATL
{
    internal struct CComBSTR { }
    internal struct CComVariant { }
    internal struct CFileTimeSpan { }
    internal struct du { }
    internal struct dv { }
    internal struct dw { }
    internal struct ea { }
    internal struct ez { }
    internal struct fa { }
}

namespace std
{
    internal struct _Container_base_aux { }
    internal struct _Fac_node { }
    internal struct ag { }
    internal struct bb { }
    internal struct nt { }
    internal struct pd { }
    internal struct rk { }
    internal struct exception { }
    internal struct logic_error { }
    internal struct runtime_error { }
    internal struct locale { internal struct facet { } }
}

// The C runtime start-up's own types (<CrtImplementationDetails>).
namespace c
{
    internal struct LanguageSupport { }
    internal class ThisModule { }
    internal static class Progress { internal enum State { NotStarted, Started, Completed } }
}
