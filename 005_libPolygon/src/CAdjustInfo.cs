/*
 * Holds five flags that name which edges of a shape are being adjusted and whether it is being
 * moved. clear resets all five, HasDirections reports whether any edge flag is set, and ToString
 * formats the flags for display.
 */
using System.Windows.Forms;

namespace libPolygon
{
    internal class CAdjustInfo
    {
        public bool left, top, right, bottom, move;

        //---------------------------------------------------------------------
        #region 변경 정보 제어 함수

        public void clear()
        {
            left =
                top =
                right =
                bottom =
                move =
                    false;
        }

        public bool HasDirections
        {
            get
            {
                // The move flag is not checked here, so a pure move with no edge flags set gives
                // false.
                if (left) return true;
                if (top) return true;
                if (right) return true;
                if (bottom) return true;
                return false;
            }
        }

        #endregion

        //---------------------------------------------------------------------
        public override string ToString()
        {
            return string.Format("Left = {0}, Top = {1}, Right = {2}, Bottom = {3}, Move = {4}",
                                 left, top, right, bottom, move);
        }
    }
}
