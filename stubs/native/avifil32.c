/* Stand-in for the Windows avifil32.dll (Video for Windows AVIFile) on Linux: the functions that
   CAvi (016_AlneNix) declares, writing and reading real AVI 1.0 (RIFF) files with one video
   stream: avih, the stream header (strh), format (strf) and name (strn), one '00dc' chunk per
   frame in the movi list and an idx1 index carrying the key-frame flags. A file opened for writing
   without OF_CREATE keeps its frames and takes new ones after them. Headers and index are written
   when the last handle to a written file is released. Little-endian hosts only. */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <fcntl.h>
#include <unistd.h>

#define MAKE_AVIERR(e) ((int32_t)(0x80044000u + (e)))
#define AVIERR_OK 0
#define AVIERR_UNSUPPORTED MAKE_AVIERR(101)
#define AVIERR_BADFORMAT MAKE_AVIERR(102)
#define AVIERR_MEMORY MAKE_AVIERR(103)
#define AVIERR_BADPARAM MAKE_AVIERR(106)
#define AVIERR_FILEREAD MAKE_AVIERR(109)
#define AVIERR_FILEWRITE MAKE_AVIERR(110)
#define AVIERR_FILEOPEN MAKE_AVIERR(111)
#define AVIERR_READONLY MAKE_AVIERR(114)
#define AVIERR_NODATA MAKE_AVIERR(115)
#define AVIERR_BUFFERTOOSMALL MAKE_AVIERR(116)

#define OF_WRITE 0x0001
#define OF_READWRITE 0x0002
#define OF_CREATE 0x1000
#define AVIIF_KEYFRAME 0x10
#define AVIF_HASINDEX 0x10
#define FIND_NEXT 0x1
#define FIND_KEY 0x10

#define FCC(s) ((uint32_t)(s)[0] | (uint32_t)(s)[1] << 8 | (uint32_t)(s)[2] << 16 | (uint32_t)(s)[3] << 24)
#define MOVI_POS 2048 /* a new file's movi LIST starts here; headers and a JUNK chunk fill the space before */
#define HDR_MAX 65536

/* AVISTREAMINFOW, laid out as CAvi.AVI_STREAM_INFO. */
typedef struct {
    uint32_t fccType, fccHandler, dwFlags, dwCaps;
    uint16_t wPriority, wLanguage;
    uint32_t dwScale, dwRate, dwStart, dwLength, dwInitialFrames, dwSuggestedBufferSize;
    int32_t dwQuality;
    uint32_t dwSampleSize;
    int32_t left, top, right, bottom;
    uint32_t dwEditCount, dwFormatChangeCount;
    uint16_t szName[64];
} StreamInfo;

typedef struct { int64_t pos; uint32_t size, flags; } Frame; /* pos: the chunk header's offset */

/* One open file; its single stream is the same object, so file and stream handles share the count. */
typedef struct {
    int fd, refs, writable, has_stream, stream_no;
    StreamInfo info;
    unsigned char *format;
    uint32_t cbformat, count, cap, maxsize;
    Frame *frames;
    int64_t movi; /* offset of the movi LIST header */
    int64_t end;  /* where the next chunk goes */
} AviFile;

static uint32_t rd32(const unsigned char *p) { uint32_t v; memcpy(&v, p, 4); return v; }
static uint16_t rd16(const unsigned char *p) { uint16_t v; memcpy(&v, p, 2); return v; }
static void wr32(unsigned char *p, uint32_t v) { memcpy(p, &v, 4); }
static void wr16(unsigned char *p, uint16_t v) { memcpy(p, &v, 2); }

static int get(AviFile *f, int64_t pos, void *p, size_t n) { return pread(f->fd, p, n, pos) == (ssize_t)n; }
static int put(AviFile *f, int64_t pos, const void *p, size_t n) { return pwrite(f->fd, p, n, pos) == (ssize_t)n; }

static int add_frame(AviFile *f, int64_t pos, uint32_t size, uint32_t flags)
{
    if (f->count == f->cap) {
        uint32_t cap = f->cap ? f->cap * 2 : 1024;
        Frame *n = realloc(f->frames, cap * sizeof(Frame));
        if (!n) return 0;
        f->frames = n;
        f->cap = cap;
    }
    f->frames[f->count].pos = pos;
    f->frames[f->count].size = size;
    f->frames[f->count].flags = flags;
    f->count++;
    if (size > f->maxsize) f->maxsize = size;
    return 1;
}

/* Reads one strl list (from p to e); keeps it when it is the first video stream. */
static void parse_strl(AviFile *f, const unsigned char *p, const unsigned char *e, int no)
{
    StreamInfo si;
    unsigned char *fmt = NULL;
    uint32_t cbfmt = 0;
    int is_video = 0;
    memset(&si, 0, sizeof si);
    while (p + 8 <= e) {
        uint32_t id = rd32(p), sz = rd32(p + 4);
        const unsigned char *d = p + 8;
        if (d + sz > e) break;
        if (id == FCC("strh") && sz >= 48) {
            si.fccType = rd32(d); si.fccHandler = rd32(d + 4); si.dwFlags = rd32(d + 8);
            si.wPriority = rd16(d + 12); si.wLanguage = rd16(d + 14); si.dwInitialFrames = rd32(d + 16);
            si.dwScale = rd32(d + 20); si.dwRate = rd32(d + 24); si.dwStart = rd32(d + 28);
            si.dwSuggestedBufferSize = rd32(d + 36); si.dwQuality = (int32_t)rd32(d + 40);
            si.dwSampleSize = rd32(d + 44);
            if (sz >= 56) {
                si.left = (int16_t)rd16(d + 48); si.top = (int16_t)rd16(d + 50);
                si.right = (int16_t)rd16(d + 52); si.bottom = (int16_t)rd16(d + 54);
            }
            is_video = si.fccType == FCC("vids");
        } else if (id == FCC("strf") && !fmt && sz) {
            if ((fmt = malloc(sz))) { memcpy(fmt, d, sz); cbfmt = sz; }
        } else if (id == FCC("strn")) {
            for (uint32_t i = 0; i < sz && i < 63 && d[i]; i++) si.szName[i] = d[i];
        }
        p = d + sz + (sz & 1);
    }
    if (is_video && !f->has_stream) {
        f->info = si;
        f->format = fmt;
        f->cbformat = cbfmt;
        f->has_stream = 1;
        f->stream_no = no;
    } else {
        free(fmt);
    }
}

/* Reads the headers and the index of an existing file. */
static int32_t parse(AviFile *f)
{
    unsigned char h[12];
    int64_t pos = 12, riff_end, idx = -1;
    uint32_t idx_size = 0;
    off_t file_size = lseek(f->fd, 0, SEEK_END);
    if (!get(f, 0, h, 12) || rd32(h) != FCC("RIFF") || rd32(h + 8) != FCC("AVI ")) return AVIERR_BADFORMAT;
    riff_end = 8 + (int64_t)rd32(h + 4);
    if (riff_end > file_size) riff_end = file_size;
    f->movi = -1;
    while (pos + 12 <= riff_end) {
        uint32_t id, sz;
        if (!get(f, pos, h, 12)) return AVIERR_FILEREAD;
        id = rd32(h); sz = rd32(h + 4);
        if (id == FCC("LIST") && rd32(h + 8) == FCC("hdrl") && sz >= 4 && sz <= HDR_MAX) {
            unsigned char *b = malloc(sz), *p, *e;
            int no = 0;
            if (!b) return AVIERR_MEMORY;
            if (!get(f, pos + 8, b, sz)) { free(b); return AVIERR_FILEREAD; }
            for (p = b + 4, e = b + sz; p + 8 <= e;) {
                uint32_t cid = rd32(p), csz = rd32(p + 4);
                if (p + 8 + csz > e) break;
                if (cid == FCC("LIST") && csz >= 4 && rd32(p + 8) == FCC("strl")) parse_strl(f, p + 12, p + 8 + csz, no++);
                p += 8 + csz + (csz & 1);
            }
            free(b);
        } else if (id == FCC("LIST") && rd32(h + 8) == FCC("movi") && f->movi < 0) {
            f->movi = pos;
            f->end = pos + 8 + sz;
        } else if (id == FCC("idx1") && idx < 0) {
            idx = pos + 8;
            idx_size = sz;
        }
        pos += 8 + (int64_t)sz + (sz & 1);
    }
    if (!f->has_stream || f->movi < 0 || idx < 0) return AVIERR_BADFORMAT;
    {
        unsigned char *b = malloc(idx_size ? idx_size : 1);
        uint32_t n = idx_size / 16, i;
        int64_t base;
        uint16_t prefix = (uint16_t)(('0' + f->stream_no / 10) | ('0' + f->stream_no % 10) << 8);
        if (!b) return AVIERR_MEMORY;
        if (!get(f, idx, b, idx_size)) { free(b); return AVIERR_FILEREAD; }
        /* Offsets count from the 'movi' fourcc (usual) or from the file start. */
        base = (n && rd32(b + 8) < f->movi + 8) ? f->movi + 8 : 0;
        for (i = 0; i < n; i++) {
            const unsigned char *e = b + i * 16;
            uint16_t kind = rd16(e + 2);
            if (rd16(e) != prefix || (kind != ('d' | 'c' << 8) && kind != ('d' | 'b' << 8))) continue;
            if (!add_frame(f, base + rd32(e + 8), rd32(e + 12), rd32(e + 4))) { free(b); return AVIERR_MEMORY; }
        }
        free(b);
    }
    return AVIERR_OK;
}

static void release(AviFile *f)
{
    close(f->fd);
    free(f->format);
    free(f->frames);
    free(f);
}

/* Writes the headers before the movi list, the index after it and the sizes. */
static void finish(AviFile *f)
{
    unsigned char *h = calloc(1, HDR_MAX), *p, *hdrl, *strl;
    uint32_t namelen = 0, i, rate = f->info.dwRate, scale = f->info.dwScale;
    uint32_t width = (uint32_t)(f->info.right - f->info.left), height = (uint32_t)(f->info.bottom - f->info.top);
    int64_t idx = f->end, file_end = idx + 8 + (int64_t)f->count * 16;
    unsigned char *ix;
    if (!h || f->cbformat >= HDR_MAX / 2) { free(h); return; }
    if (f->cbformat >= 12) { width = rd32(f->format + 4); height = rd32(f->format + 8); }
    while (namelen < 64 && f->info.szName[namelen]) namelen++;

    p = h;
    wr32(p, FCC("RIFF")); wr32(p + 4, (uint32_t)(file_end - 8)); wr32(p + 8, FCC("AVI "));
    hdrl = p + 12;
    wr32(hdrl, FCC("LIST")); wr32(hdrl + 8, FCC("hdrl"));
    p = hdrl + 12;
    wr32(p, FCC("avih")); wr32(p + 4, 56);
    wr32(p + 8, rate ? (uint32_t)(1000000.0 * scale / rate) : 0);
    wr32(p + 20, f->has_stream ? AVIF_HASINDEX : 0);
    wr32(p + 24, f->count);
    wr32(p + 32, f->has_stream ? 1 : 0);
    wr32(p + 36, f->maxsize);
    wr32(p + 40, width); wr32(p + 44, height);
    p += 64;
    if (f->has_stream) {
        strl = p;
        wr32(strl, FCC("LIST")); wr32(strl + 8, FCC("strl"));
        p = strl + 12;
        wr32(p, FCC("strh")); wr32(p + 4, 56);
        wr32(p + 8, f->info.fccType); wr32(p + 12, f->info.fccHandler); wr32(p + 16, f->info.dwFlags);
        wr16(p + 20, f->info.wPriority); wr16(p + 22, f->info.wLanguage); wr32(p + 24, f->info.dwInitialFrames);
        wr32(p + 28, scale); wr32(p + 32, rate); wr32(p + 36, f->info.dwStart); wr32(p + 40, f->count);
        wr32(p + 44, f->maxsize); wr32(p + 48, (uint32_t)f->info.dwQuality); wr32(p + 52, f->info.dwSampleSize);
        wr16(p + 56, (uint16_t)f->info.left); wr16(p + 58, (uint16_t)f->info.top);
        wr16(p + 60, (uint16_t)f->info.right); wr16(p + 62, (uint16_t)f->info.bottom);
        p += 64;
        wr32(p, FCC("strf")); wr32(p + 4, f->cbformat);
        if (f->cbformat) memcpy(p + 8, f->format, f->cbformat);
        p += 8 + f->cbformat + (f->cbformat & 1);
        if (namelen) {
            wr32(p, FCC("strn")); wr32(p + 4, namelen + 1);
            for (i = 0; i < namelen; i++) p[8 + i] = f->info.szName[i] < 256 ? (unsigned char)f->info.szName[i] : '?';
            p += 8 + namelen + 1 + ((namelen + 1) & 1);
        }
        wr32(strl + 4, (uint32_t)(p - strl - 8));
    }
    wr32(hdrl + 4, (uint32_t)(p - hdrl - 8));
    /* JUNK fills the rest up to the movi list; the headers must fit before it. */
    if (f->movi + 12 > HDR_MAX || (p - h != f->movi && p - h + 8 > f->movi)) { free(h); return; }
    if (p - h != f->movi) { wr32(p, FCC("JUNK")); wr32(p + 4, (uint32_t)(f->movi - (p - h) - 8)); }
    wr32(h + f->movi, FCC("LIST")); wr32(h + f->movi + 4, (uint32_t)(f->end - f->movi - 8)); wr32(h + f->movi + 8, FCC("movi"));
    put(f, 0, h, (size_t)f->movi + 12);
    free(h);

    ix = malloc(8 + (size_t)f->count * 16);
    if (!ix) return;
    wr32(ix, FCC("idx1")); wr32(ix + 4, f->count * 16);
    for (i = 0; i < f->count; i++) {
        unsigned char *e = ix + 8 + i * 16;
        wr32(e, FCC("00dc"));
        wr32(e + 4, f->frames[i].flags);
        wr32(e + 8, (uint32_t)(f->frames[i].pos - (f->movi + 8)));
        wr32(e + 12, f->frames[i].size);
    }
    put(f, idx, ix, 8 + (size_t)f->count * 16);
    free(ix);
    if (ftruncate(f->fd, file_end) != 0) return;
}

void AVIFileInit(void) {}
void AVIFileExit(void) {}

/* mode: OF_WRITE|OF_CREATE makes a new file; OF_WRITE alone opens one to append; else read-only.
   CAvi passes the handler class as 0. */
int32_t AVIFileOpen(AviFile **ppfile, const char *path, uint32_t mode, int32_t clsidHandler)
{
    AviFile *f;
    int32_t err = AVIERR_OK;
    char mapped[4096];
    (void)clsidHandler;
    if (!ppfile || !path) return AVIERR_BADPARAM;
    /* Under MONO_IOMAP, Mono's own file calls read '\' as '/' (016 names recordings Driver + ":\" +
       file); so does this, so that both reach the same file. */
    if (getenv("MONO_IOMAP") && strlen(path) < sizeof mapped) {
        char *c;
        strcpy(mapped, path);
        for (c = mapped; *c; c++) if (*c == '\\') *c = '/';
        path = mapped;
    }
    *ppfile = NULL;
    if (!(f = calloc(1, sizeof *f))) return AVIERR_MEMORY;
    f->refs = 1;
    f->writable = (mode & (OF_WRITE | OF_READWRITE)) != 0;
    if (mode & OF_CREATE) {
        f->writable = 1;
        f->fd = open(path, O_RDWR | O_CREAT | O_TRUNC, 0644);
        f->movi = MOVI_POS;
        f->end = MOVI_POS + 12;
    } else {
        f->fd = open(path, f->writable ? O_RDWR : O_RDONLY);
        if (f->fd >= 0) err = parse(f);
    }
    if (f->fd < 0) { free(f); return AVIERR_FILEOPEN; }
    if (err != AVIERR_OK) { release(f); return err; }
    *ppfile = f;
    return AVIERR_OK;
}

uint32_t AVIFileRelease(AviFile *f)
{
    if (!f) return 0;
    if (--f->refs > 0) return (uint32_t)f->refs;
    if (f->writable) finish(f);
    release(f);
    return 0;
}

/* The stream handle is the file; releasing it drops one reference to the file. */
uint32_t AVIStreamRelease(AviFile *f) { return AVIFileRelease(f); }

/* fccType 0 takes any type; the file holds one stream, so only lParam 0 finds it. */
int32_t AVIFileGetStream(AviFile *f, AviFile **ppavi, uint32_t fccType, int32_t lParam)
{
    if (!ppavi) return AVIERR_BADPARAM;
    *ppavi = NULL;
    if (!f || !f->has_stream || lParam != 0 || (fccType && fccType != f->info.fccType)) return AVIERR_NODATA;
    f->refs++;
    *ppavi = f;
    return AVIERR_OK;
}

int32_t AVIFileCreateStreamW(AviFile *f, AviFile **ppavi, const StreamInfo *psi)
{
    if (!ppavi || !psi || !f) return AVIERR_BADPARAM;
    *ppavi = NULL;
    if (!f->writable) return AVIERR_READONLY;
    if (f->has_stream) return AVIERR_UNSUPPORTED;
    f->info = *psi;
    f->info.dwLength = 0;
    f->has_stream = 1;
    f->refs++;
    *ppavi = f;
    return AVIERR_OK;
}

int32_t AVIStreamSetFormat(AviFile *f, int32_t lPos, const void *format, int32_t cbFormat)
{
    unsigned char *n;
    (void)lPos;
    if (!f || !format || cbFormat <= 0 || cbFormat >= HDR_MAX / 2) return AVIERR_BADPARAM;
    if (!f->writable) return AVIERR_READONLY;
    if (!(n = malloc((size_t)cbFormat))) return AVIERR_MEMORY;
    memcpy(n, format, (size_t)cbFormat);
    free(f->format);
    f->format = n;
    f->cbformat = (uint32_t)cbFormat;
    return AVIERR_OK;
}

int32_t AVIStreamLength(AviFile *f) { return f ? (int32_t)f->count : -1; }

int32_t AVIStreamInfoW(AviFile *f, StreamInfo *psi, int32_t lSize)
{
    StreamInfo si;
    if (!f || !psi || lSize < 0) return AVIERR_BADPARAM;
    si = f->info;
    si.dwLength = f->count;
    if (si.dwSuggestedBufferSize < f->maxsize) si.dwSuggestedBufferSize = f->maxsize;
    memcpy(psi, &si, (size_t)lSize < sizeof si ? (size_t)lSize : sizeof si);
    return AVIERR_OK;
}

/* Appends one frame at lStart, which must be the stream's length (or -1 for the end). CAvi passes
   the two written-count pointers as 0. */
int32_t AVIStreamWrite(AviFile *f, int32_t lStart, int32_t lSamples, const void *buf, int32_t cb,
                       uint32_t flags, int32_t plSampWritten, int32_t plBytesWritten)
{
    unsigned char h[8], pad = 0;
    (void)lSamples; (void)plSampWritten; (void)plBytesWritten;
    if (!f || !f->has_stream || cb < 0 || (cb && !buf)) return AVIERR_BADPARAM;
    if (!f->writable) return AVIERR_READONLY;
    if (lStart != -1 && (uint32_t)lStart != f->count) return AVIERR_BADPARAM;
    wr32(h, FCC("00dc")); wr32(h + 4, (uint32_t)cb);
    if (!put(f, f->end, h, 8) || (cb && !put(f, f->end + 8, buf, (size_t)cb)) ||
        ((cb & 1) && !put(f, f->end + 8 + cb, &pad, 1)))
        return AVIERR_FILEWRITE;
    if (!add_frame(f, f->end, (uint32_t)cb, flags & AVIIF_KEYFRAME)) return AVIERR_MEMORY;
    f->end += 8 + cb + (cb & 1);
    return AVIERR_OK;
}

/* Reads frame lStart. Without a buffer it only reports the frame's size in *plBytes. */
int32_t AVIStreamRead(AviFile *f, int32_t lStart, int32_t lSamples, void *buf, int32_t cbBuffer,
                      int32_t *plBytes, int32_t *plSamples)
{
    Frame *fr;
    (void)lSamples;
    if (!f) return AVIERR_BADPARAM;
    if (lStart < 0 || (uint32_t)lStart >= f->count) return AVIERR_NODATA;
    fr = &f->frames[lStart];
    if (buf) {
        if ((uint32_t)cbBuffer < fr->size) return AVIERR_BUFFERTOOSMALL;
        if (!get(f, fr->pos + 8, buf, fr->size)) return AVIERR_FILEREAD;
    }
    if (plBytes) *plBytes = (int32_t)fr->size;
    if (plSamples) *plSamples = 1;
    return AVIERR_OK;
}

/* With FIND_KEY: the first key frame at or after lPos (FIND_NEXT) or at or before it (otherwise);
   -1 when there is none. Without FIND_KEY: lPos itself when it is a frame. */
int32_t AVIStreamFindSample(AviFile *f, int32_t lPos, int32_t lFlags)
{
    int64_t i;
    if (!f || !f->count) return -1;
    if (!(lFlags & FIND_KEY)) return (lPos >= 0 && (uint32_t)lPos < f->count) ? lPos : -1;
    if (lFlags & FIND_NEXT) {
        for (i = lPos < 0 ? 0 : lPos; i < f->count; i++)
            if (f->frames[i].flags & AVIIF_KEYFRAME) return (int32_t)i;
    } else {
        for (i = lPos >= (int64_t)f->count ? (int64_t)f->count - 1 : lPos; i >= 0; i--)
            if (f->frames[i].flags & AVIIF_KEYFRAME) return (int32_t)i;
    }
    return -1;
}
