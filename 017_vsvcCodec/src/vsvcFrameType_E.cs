/*
 * Names three frame-type values, with type_Auto at -1 beside 0 and 1.
 */
namespace vsvcCodec
{
	public enum vsvcFrameType_E
	{
		type_pFrame = 1,
		type_Auto = -1,
		type_iFrame = 0
	}
}
