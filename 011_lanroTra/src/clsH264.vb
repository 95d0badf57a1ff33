''' <summary>
''' The H264LIB.dll calls the decode view makes (016's CWin32 declares the same DLL). On Linux
''' stubs/native/H264LIB.c serves them: it decodes through libavcodec into the caller's 24-bit DIB.
''' </summary>
Public Class clsH264
    Public Declare Function H264CodecOpen Lib "H264LIB.dll" () As IntPtr
    Public Declare Function H264CodecReset Lib "H264LIB.dll" (ByVal Id As IntPtr) As Int32
    Public Declare Function H264CodecClose Lib "H264LIB.dll" (ByVal Id As IntPtr) As Int32
    ''' <summary>
    ''' Returns 0 for a picture written into lpBmpInfo/lpBmpData, -11 when none is ready yet, other
    ''' negative values on errors.
    ''' </summary>
    Public Declare Function H264CodecDecompress Lib "H264LIB.dll" (ByVal Id As IntPtr, ByVal lpH264Data As Byte(), ByVal DataSize As Int32, _
        ByVal lpBmpInfo As IntPtr, ByVal lpBmpData As IntPtr, ByVal sz As Int32, ByVal Interlace As Int32) As Int32
    Public Declare Function VideoRenderOpen Lib "H264LIB.dll" () As IntPtr
    Public Declare Function VideoRenderClose Lib "H264LIB.dll" (ByVal id As IntPtr) As Int32
End Class
