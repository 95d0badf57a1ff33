/* Stand-in for H264LIB.dll on Linux: the codec calls that CH264/CWin32 (016) and 011 make hand the
   H.264 and HEVC (Annex B) data on to Debian's libavcodec and write each picture as a 24-bit DIB:
   BGR, rows padded to 4 bytes, bottom-up when the caller's BITMAPINFOHEADER has a positive height
   (the pixel area of a .bmp file), with the picture's size written into that header. Interlace 2
   blends the two fields; the Median call also takes out spot noise with a 3x3 median. Without a
   picture, an H.264 sequence parameter set still gives the size. Results: 0 a picture,
   AVERROR(EAGAIN) (-11) no new picture yet, other negative values libavcodec's errors.
   BmpReSizeEx scales a part of a DIB (nearest pixel). The Direct3D render calls (VideoRender*)
   are plain stand-ins that draw nothing. */
#include <stddef.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <libavcodec/avcodec.h>
#include <libavutil/pixdesc.h>

typedef struct __attribute__((packed)) { /* CWin32.BMPBufferInfo (Pack = 1) */
    void *Id;
    int32_t biWidth, biHeight, biBitCount;
    void *buffer;
    int32_t bufferSize;
} BMPBufferInfo;
typedef void (*SetBufferCallback)(BMPBufferInfo *p);

typedef struct __attribute__((packed)) { /* BITMAPINFOHEADER; callers hand it at .bmp offset 14 */
    uint32_t biSize;
    int32_t biWidth, biHeight;
    uint16_t biPlanes, biBitCount;
    uint32_t biCompression, biSizeImage;
    int32_t biXPelsPerMeter, biYPelsPerMeter;
    uint32_t biClrUsed, biClrImportant;
} BITMAPINFOHEADER;

typedef struct {
    AVCodecContext *dec[2]; /* H.264, HEVC; each opened on first use */
    AVPacket *pkt;
    AVFrame *frame, *last;
    SetBufferCallback cb;
    uint8_t *rgb, *out; /* picture as packed BGR rows (and as much again for the filter), callback DIB */
    size_t rgb_size, out_size;
} Codec;

/* ---- H.264 sequence parameter set: the picture size ---- */
typedef struct { const uint8_t *p; size_t n, i; } Bits;

static unsigned u(Bits *b, int k)
{
    unsigned v = 0;
    while (k-- > 0) {
        v <<= 1;
        if (b->i < b->n * 8)
            v |= (b->p[b->i >> 3] >> (7 - (b->i & 7))) & 1;
        b->i++;
    }
    return v;
}
static unsigned ue(Bits *b)
{
    int z = 0;
    while (z < 32 && !u(b, 1))
        z++;
    return z >= 32 ? 0 : (1u << z) - 1 + u(b, z);
}
static int se(Bits *b)
{
    unsigned k = ue(b);
    return (k & 1) ? (int)((k + 1) / 2) : -(int)(k / 2);
}

static int sps_size(const uint8_t *d, int n, int *w, int *h)
{
    for (int i = 0; i + 4 < n; i++) {
        if (d[i] || d[i + 1] || d[i + 2] != 1 || (d[i + 3] & 0x1f) != 7)
            continue;
        uint8_t r[512];
        size_t m = 0;
        for (int j = i + 4, z = 0; j < n && m < sizeof r; j++) { /* drop emulation bytes */
            if (z >= 2 && d[j] == 3) { z = 0; continue; }
            z = d[j] ? 0 : z + 1;
            r[m++] = d[j];
        }
        Bits b = { r, m, 0 };
        unsigned profile = u(&b, 8), cf = 1, sep = 0;
        u(&b, 16);
        ue(&b);
        if (profile == 100 || profile == 110 || profile == 122 || profile == 244 || profile == 44 ||
            profile == 83 || profile == 86 || profile == 118 || profile == 128 || profile == 138 ||
            profile == 139 || profile == 134 || profile == 135) {
            cf = ue(&b);
            if (cf == 3)
                sep = u(&b, 1);
            ue(&b);
            ue(&b);
            u(&b, 1);
            if (u(&b, 1)) /* scaling lists */
                for (int k = 0; k < (cf != 3 ? 8 : 12); k++)
                    if (u(&b, 1))
                        for (int j = 0, last = 8, next = 8; j < (k < 6 ? 16 : 64); j++) {
                            if (next)
                                next = (last + se(&b) + 256) % 256;
                            last = next ? next : last;
                        }
        }
        ue(&b);
        unsigned poc = ue(&b);
        if (poc == 0)
            ue(&b);
        else if (poc == 1) {
            u(&b, 1);
            se(&b);
            se(&b);
            unsigned k = ue(&b);
            if (k > 255)
                return 0;
            while (k--)
                se(&b);
        }
        ue(&b);
        u(&b, 1);
        unsigned wm = ue(&b) + 1, hm = ue(&b) + 1, fmo = u(&b, 1), cl = 0, cr = 0, ct = 0, cb = 0;
        if (!fmo)
            u(&b, 1);
        u(&b, 1);
        if (u(&b, 1)) {
            cl = ue(&b);
            cr = ue(&b);
            ct = ue(&b);
            cb = ue(&b);
        }
        unsigned ca = sep ? 0 : cf, cx = (ca == 1 || ca == 2) ? 2 : 1, cy = (ca == 1 ? 2 : 1) * (2 - fmo);
        *w = (int)(wm * 16 - cx * (cl + cr));
        *h = (int)((2 - fmo) * hm * 16 - cy * (ct + cb));
        return *w > 0 && *h > 0;
    }
    return 0;
}

/* ---- picture conversion and filters ---- */
static uint8_t clip(int v) { return v < 0 ? 0 : v > 255 ? 255 : (uint8_t)v; }

static int grow(uint8_t **p, size_t *size, size_t need)
{
    if (*size >= need)
        return 1;
    uint8_t *q = realloc(*p, need);
    if (!q)
        return 0;
    *p = q;
    *size = need;
    return 1;
}

/* 8-bit planar YUV to packed BGR rows in c->rgb. */
static int to_rgb(Codec *c, const AVFrame *f)
{
    const AVPixFmtDescriptor *d = av_pix_fmt_desc_get(f->format);
    if (!d || (d->flags & AV_PIX_FMT_FLAG_RGB) || d->nb_components < 3 || d->comp[0].depth != 8 ||
        d->comp[1].plane != 1 || d->comp[2].plane != 2)
        return 0;
    size_t n = (size_t)f->width * f->height * 3;
    if (!grow(&c->rgb, &c->rgb_size, 2 * n))
        return 0;
    int full = f->color_range == AVCOL_RANGE_JPEG || f->format == AV_PIX_FMT_YUVJ420P ||
               f->format == AV_PIX_FMT_YUVJ422P || f->format == AV_PIX_FMT_YUVJ444P;
    int bt709 = f->colorspace == AVCOL_SPC_BT709;
    int ky = full ? 256 : 298, yo = full ? 0 : 16; /* coefficients x256 */
    int rv = full ? (bt709 ? 403 : 359) : (bt709 ? 459 : 409);
    int gu = full ? (bt709 ? 48 : 88) : (bt709 ? 55 : 100);
    int gv = full ? (bt709 ? 120 : 183) : (bt709 ? 136 : 208);
    int bu = full ? (bt709 ? 475 : 454) : (bt709 ? 541 : 516);
    int sw = d->log2_chroma_w, sh = d->log2_chroma_h;
    for (int y = 0; y < f->height; y++) {
        const uint8_t *Y = f->data[0] + (size_t)y * f->linesize[0];
        const uint8_t *U = f->data[1] + (size_t)(y >> sh) * f->linesize[1];
        const uint8_t *V = f->data[2] + (size_t)(y >> sh) * f->linesize[2];
        uint8_t *o = c->rgb + (size_t)y * f->width * 3;
        for (int x = 0; x < f->width; x++, o += 3) {
            int l = (Y[x] - yo) * ky + 128, cu = U[x >> sw] - 128, cv = V[x >> sw] - 128;
            o[0] = clip((l + bu * cu) >> 8);
            o[1] = clip((l - gu * cu - gv * cv) >> 8);
            o[2] = clip((l + rv * cv) >> 8);
        }
    }
    return 1;
}

/* Each odd line becomes the mean of the even lines around it. */
static void deinterlace(uint8_t *p, int w, int h)
{
    ptrdiff_t s = (ptrdiff_t)w * 3;
    for (int y = 1; y < h; y += 2) {
        uint8_t *r = p + y * s;
        if (y + 1 < h)
            for (ptrdiff_t i = 0; i < s; i++)
                r[i] = (uint8_t)((r[i - s] + r[i + s] + 1) >> 1);
        else
            memcpy(r, r - s, s);
    }
}

#define S(a, b) { if (v[a] > v[b]) { uint8_t t = v[a]; v[a] = v[b]; v[b] = t; } }
static uint8_t med9(uint8_t *v)
{
    S(1, 2) S(4, 5) S(7, 8) S(0, 1) S(3, 4) S(6, 7) S(1, 2) S(4, 5) S(7, 8) S(0, 3) S(5, 8) S(4, 7)
    S(3, 6) S(1, 4) S(2, 5) S(4, 7) S(4, 2) S(6, 4) S(4, 2)
    return v[4];
}

/* 3x3 median of each colour; the border keeps its pixels. */
static void median(uint8_t *p, uint8_t *tmp, int w, int h)
{
    ptrdiff_t s = (ptrdiff_t)w * 3;
    memcpy(tmp, p, (size_t)(s * h));
    for (int y = 1; y + 1 < h; y++)
        for (ptrdiff_t i = 3; i + 3 < s; i++) {
            const uint8_t *q = tmp + y * s + i;
            uint8_t v[9] = { q[-s - 3], q[-s], q[-s + 3], q[-3], q[0], q[3], q[s - 3], q[s], q[s + 3] };
            p[y * s + i] = med9(v);
        }
}

/* Rows of c->rgb into a DIB pixel area with 4-byte row padding. */
static void emit(const Codec *c, uint8_t *dst, int w, int h, int bottom_up)
{
    size_t s = (size_t)w * 3, stride = (s + 3) & ~(size_t)3;
    for (int y = 0; y < h; y++) {
        uint8_t *r = dst + (size_t)(bottom_up ? h - 1 - y : y) * stride;
        memcpy(r, c->rgb + y * s, s);
        memset(r + s, 0, stride - s);
    }
}

static void set_header(BITMAPINFOHEADER *bi, int w, int h, uint32_t size)
{
    bi->biSize = 40;
    bi->biWidth = w;
    bi->biHeight = bi->biHeight < 0 ? -h : h;
    bi->biPlanes = 1;
    bi->biBitCount = 24;
    bi->biCompression = 0;
    bi->biSizeImage = size;
}

static AVCodecContext *decoder(Codec *c, int hevc)
{
    if (!c->dec[hevc]) {
        const AVCodec *codec = avcodec_find_decoder(hevc ? AV_CODEC_ID_HEVC : AV_CODEC_ID_H264);
        AVCodecContext *d = codec ? avcodec_alloc_context3(codec) : NULL;
        if (d && avcodec_open2(d, codec, NULL) < 0)
            avcodec_free_context(&d);
        c->dec[hevc] = d;
    }
    return c->dec[hevc];
}

static int decompress(Codec *c, int hevc, const uint8_t *data, int size, BITMAPINFOHEADER *bi,
                      uint8_t *bits, int sz, int interlace, int filter)
{
    AVCodecContext *d;
    if (!c || !data || size <= 0 || !bi)
        return AVERROR(EINVAL);
    if (!(d = decoder(c, hevc)))
        return AVERROR_DECODER_NOT_FOUND;
    c->pkt->data = (uint8_t *)data;
    c->pkt->size = size;
    int sent = avcodec_send_packet(d, c->pkt), got = 0;
    while (avcodec_receive_frame(d, c->frame) == 0) { /* keep the newest picture */
        av_frame_unref(c->last);
        av_frame_move_ref(c->last, c->frame);
        got = 1;
    }
    if (!got) {
        int w, h;
        if (hevc || !sps_size(data, size, &w, &h))
            return sent < 0 ? sent : AVERROR(EAGAIN);
        set_header(bi, w, h, (uint32_t)(((w * 3 + 3) & ~3) * h));
        return AVERROR(EAGAIN);
    }
    const AVFrame *f = c->last;
    int w = f->width, h = f->height, ok = to_rgb(c, f);
    size_t need = (size_t)((w * 3 + 3) & ~3) * h;
    av_frame_unref(c->last);
    if (!ok)
        return AVERROR_PATCHWELCOME;
    if (interlace == 2)
        deinterlace(c->rgb, w, h);
    if (filter)
        median(c->rgb, c->rgb + (size_t)w * h * 3, w, h);
    if (c->cb && (w != bi->biWidth || h != abs(bi->biHeight))) {
        /* Another size: the caller takes the picture through its callback and resizes. */
        if (!grow(&c->out, &c->out_size, need))
            return AVERROR(ENOMEM);
        emit(c, c->out, w, h, 1);
        BMPBufferInfo p = { c, w, h, 24, c->out, (int32_t)need };
        c->cb(&p);
        return 0;
    }
    set_header(bi, w, h, (uint32_t)need);
    if (!bits || (size_t)sz < need)
        return AVERROR(ENOSPC);
    emit(c, bits, w, h, bi->biHeight > 0);
    return 0;
}

void *H264CodecOpen(void)
{
    Codec *c = calloc(1, sizeof *c);
    if (c && (c->pkt = av_packet_alloc()) && (c->frame = av_frame_alloc()) && (c->last = av_frame_alloc()))
        return c;
    if (c) {
        av_packet_free(&c->pkt);
        av_frame_free(&c->frame);
        free(c);
    }
    return NULL;
}

int H264CodecReset(void *id)
{
    Codec *c = id;
    if (!c)
        return -1;
    for (int i = 0; i < 2; i++)
        if (c->dec[i])
            avcodec_flush_buffers(c->dec[i]);
    return 0;
}

int H264CodecClose(void *id)
{
    Codec *c = id;
    if (!c)
        return -1;
    for (int i = 0; i < 2; i++)
        avcodec_free_context(&c->dec[i]);
    av_packet_free(&c->pkt);
    av_frame_free(&c->frame);
    av_frame_free(&c->last);
    free(c->rgb);
    free(c->out);
    free(c);
    return 0;
}

int H264CodecSetCallback(void *id, SetBufferCallback cb)
{
    Codec *c = id;
    if (!c)
        return -1;
    c->cb = cb;
    return 0;
}

int H264CodecDecompress(void *id, const uint8_t *data, int size, BITMAPINFOHEADER *bi, uint8_t *bits,
                        int sz, int interlace)
{
    return decompress(id, 0, data, size, bi, bits, sz, interlace, 0);
}

int H264CodecDecompressMedian(void *id, const uint8_t *data, int size, BITMAPINFOHEADER *bi,
                              uint8_t *bits, int sz, int interlace)
{
    return decompress(id, 0, data, size, bi, bits, sz, interlace, 1);
}

int H265CodecDecompress(void *id, const uint8_t *data, int size, BITMAPINFOHEADER *bi, uint8_t *bits,
                        int sz, int interlace)
{
    return decompress(id, 1, data, size, bi, bits, sz, interlace, 0);
}

/* Scales the rectangle (x, y, w, h) of a 24-bit DIB, read in its header's row order, to the whole
   24-bit destination, written top row first: StretchDIB's callers hand a GDI+ Bitmap's rows.
   Method (fill or keep the aspect) is taken as fill, the only one the callers pass. */
void BmpReSizeEx(const BITMAPINFOHEADER *sh, const uint8_t *src, int x, int y, int w, int h,
                 const BITMAPINFOHEADER *dh, uint8_t *dst, int method)
{
    (void)method;
    if (!sh || !src || !dh || !dst || sh->biBitCount != 24 || dh->biBitCount != 24)
        return;
    int sw = sh->biWidth, sht = abs(sh->biHeight), dw = dh->biWidth, dht = abs(dh->biHeight);
    if (x < 0)
        x = 0;
    if (y < 0)
        y = 0;
    if (x + w > sw)
        w = sw - x;
    if (y + h > sht)
        h = sht - y;
    if (w <= 0 || h <= 0 || dw <= 0 || dht <= 0)
        return;
    size_t ss = ((size_t)sw * 3 + 3) & ~(size_t)3, ds = ((size_t)dw * 3 + 3) & ~(size_t)3;
    for (int dy = 0; dy < dht; dy++) {
        int sy = y + (int)((int64_t)dy * h / dht);
        const uint8_t *sr = src + (size_t)(sh->biHeight > 0 ? sht - 1 - sy : sy) * ss;
        uint8_t *dr = dst + (size_t)dy * ds;
        for (int dx = 0; dx < dw; dx++, dr += 3)
            memcpy(dr, sr + (size_t)(x + (int)((int64_t)dx * w / dw)) * 3, 3);
    }
}

/* Direct3D video render: plain stand-ins. */
void *VideoRenderOpen(void) { return calloc(1, 1); }

int VideoRenderClose(void *id)
{
    free(id);
    return 0;
}

int VideoRenderFrame(void *hwnd, int xd, int yd, int w, int h, int xs, int ys, unsigned start,
                     unsigned lines, const void *bits, const void *bmi, unsigned use, void *id)
{
    (void)hwnd; (void)xd; (void)yd; (void)w; (void)h; (void)xs; (void)ys; (void)start; (void)bits;
    (void)bmi; (void)use; (void)id;
    return (int)lines;
}
