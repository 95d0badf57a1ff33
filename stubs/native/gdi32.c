/* Stand-in for the Windows gdi32.dll on Linux: SetDIBitsToDevice, which 015's video controls call to
   put a picture on a window's device context, is a plain stand-in: it draws nothing and reports
   every scan line as set. */
#include <stdint.h>

int SetDIBitsToDevice(void *hdc, int xd, int yd, uint32_t w, uint32_t h, int xs, int ys,
                      uint32_t start, uint32_t lines, const void *bits, const void *bmi, uint32_t use)
{
    (void)hdc; (void)xd; (void)yd; (void)w; (void)h; (void)xs; (void)ys; (void)start; (void)bits;
    (void)bmi; (void)use;
    return (int)lines;
}
