/*
 * Enumerates result codes as int values, with vsvcERR_OK at zero, fourteen negative codes below it
 * and four positive codes above it.
 */
namespace vsvcCodec
{
	public enum vsvcERR_E
	{
		/// <summary>
		/// The values are not contiguous, jumping from -10 to -100, -200, -201 and -400, so range
		/// checks need care.
		/// </summary>
		vsvcERR_CUSTOM = -400,
		vsvcERR_BADIMAGESIZE = -201,
		vsvcERR_BADBITDEPTH = -200,
		vsvcERR_ERROR = -100,
		vsvcERR_ABORT = -10,
		vsvcERR_CANTUPDATE = -9,
		vsvcERR_BADHANDLE = -8,
		vsvcERR_BADSIZE = -7,
		vsvcERR_BADPARAM = -6,
		vsvcERR_BADFLAGS = -5,
		vsvcERR_INTERNAL = -4,
		vsvcERR_MEMORY = -3,
		vsvcERR_BADFORMAT = -2,
		vsvcERR_UNSUPPORTED = -1,
		vsvcERR_OK = 0,
		vsvcERR_DONTDRAW = 1,
		vsvcERR_NEWPALETTE = 2,
		vsvcERR_GOTOKEYFRAME = 3,
		vsvcERR_STOPDRAWING = 4
	}
}
