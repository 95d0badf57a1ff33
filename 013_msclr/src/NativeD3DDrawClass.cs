// The native calls that D3DDraw, the frame wrappers and msclr name on NativeD3DDrawClass are declared in Module1.
global using NativeD3DDrawClass = Module1;
