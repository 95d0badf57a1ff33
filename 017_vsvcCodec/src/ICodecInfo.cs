/*
 * Declares a resettable contract whose Initialized result marshals as a single byte.
 */
using System.Runtime.InteropServices;

namespace vsvcCodec
{
	public interface ICodecInfo
	{
		void Reset();

		[return: MarshalAs(UnmanagedType.U1)]
		bool Initialized();
	}
}
