/* Stand-in for PicProcess.dll on Linux: the picture compare behind 015's smart search
   (TxNVRDisplay.StartCompare/PicCompare). PicProcessInit gives a session its rectangle (left, top,
   right, bottom, in picture pixels from the top left, right and bottom excluded), a threshold and
   a ratio. The first picture PicProcessCompare gets is the reference; each later one is compared
   with it and reported changed (1) when more than Ratio percent of the rectangle's pixels differ
   from the reference in brightness by more than Threshold (0 to 255), else 0. Pictures are 24-bit
   DIBs: a BITMAPINFOHEADER and the pixel area of a .bmp file. */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <pthread.h>

typedef struct __attribute__((packed)) {
    uint32_t biSize;
    int32_t biWidth, biHeight;
    uint16_t biPlanes, biBitCount;
} BITMAPINFOHEADER; /* the fields read here */

typedef struct {
    int used, left, top, right, bottom, threshold, ratio, w, h;
    uint8_t *ref; /* brightness of the reference, rows from the top */
} Session;

#define SESSIONS 16
static Session sessions[SESSIONS];
static pthread_mutex_t mu = PTHREAD_MUTEX_INITIALIZER;

static Session *get(int id) { return id >= 0 && id < SESSIONS && sessions[id].used ? &sessions[id] : NULL; }

int PicProcessOpen(void)
{
    int id = -1;
    pthread_mutex_lock(&mu);
    for (int i = 0; i < SESSIONS && id < 0; i++)
        if (!sessions[i].used) {
            memset(&sessions[i], 0, sizeof sessions[i]);
            sessions[i].used = 1;
            id = i;
        }
    pthread_mutex_unlock(&mu);
    return id;
}

short PicProcessInit(int id, int left, int top, int right, int bottom, int threshold, int ratio)
{
    Session *s = get(id);
    if (!s)
        return -1;
    s->left = left;
    s->top = top;
    s->right = right;
    s->bottom = bottom;
    s->threshold = threshold;
    s->ratio = ratio;
    free(s->ref);
    s->ref = NULL;
    return 0;
}

short PicProcessCompare(int id, const BITMAPINFOHEADER *bi, const uint8_t *bits, int size, short method)
{
    (void)method;
    Session *s = get(id);
    if (!s || !bi || !bits || bi->biBitCount != 24 || bi->biWidth <= 0 || !bi->biHeight)
        return 0;
    int w = bi->biWidth, h = abs(bi->biHeight);
    size_t stride = ((size_t)w * 3 + 3) & ~(size_t)3;
    uint8_t *y = malloc((size_t)w * h);
    if (size < 0 || (size_t)size < stride * h || !y) {
        free(y);
        return 0;
    }
    for (int r = 0; r < h; r++) {
        const uint8_t *p = bits + (size_t)(bi->biHeight > 0 ? h - 1 - r : r) * stride;
        for (int x = 0; x < w; x++, p += 3)
            y[(size_t)r * w + x] = (uint8_t)((p[0] * 29 + p[1] * 150 + p[2] * 77) >> 8);
    }
    if (!s->ref || s->w != w || s->h != h) { /* the reference */
        free(s->ref);
        s->ref = y;
        s->w = w;
        s->h = h;
        return 0;
    }
    int l = s->left < 0 ? 0 : s->left, t = s->top < 0 ? 0 : s->top;
    int r = s->right > w ? w : s->right, b = s->bottom > h ? h : s->bottom;
    long area = 0, diff = 0;
    for (int row = t; row < b; row++)
        for (int x = l; x < r; x++, area++)
            diff += abs(y[(size_t)row * w + x] - s->ref[(size_t)row * w + x]) > s->threshold;
    free(y);
    return area > 0 && diff * 100 > (long)s->ratio * area;
}

short PicProcessClose(int id)
{
    Session *s = get(id);
    if (!s)
        return -1;
    pthread_mutex_lock(&mu);
    free(s->ref);
    memset(s, 0, sizeof *s);
    pthread_mutex_unlock(&mu);
    return 0;
}
