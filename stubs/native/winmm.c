/* Stand-in for the Windows winmm.dll on Linux: timeBeginPeriod/timeEndPeriod, and one silent wave
   device each way. waveOut takes the buffers written to it and reports each one done when it
   would have finished playing at the format's byte rate (nAvgBytesPerSec); waveIn fills the
   buffers added to it with silence at that pace. Done buffers get WHDR_DONE and, when opened with
   CALLBACK_FUNCTION, the callback gets the MM_WOM_/MM_WIM_ messages as on Windows: OPEN and
   CLOSE, and DONE/DATA with the header's address from the device's thread; as on Windows, the
   callback calls no wave functions. The WAVEHDR must stay at its address (unmanaged or pinned) until it is
   done. No event, window or thread callbacks. */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <pthread.h>
#include <time.h>

#define MMSYSERR_NOERROR 0
#define MMSYSERR_BADDEVICEID 2
#define MMSYSERR_NOTSUPPORTED 8
#define MMSYSERR_INVALHANDLE 5
#define MMSYSERR_NOMEM 7
#define MMSYSERR_INVALPARAM 11
#define WAVERR_BADFORMAT 32
#define WAVERR_STILLPLAYING 33
#define WAVERR_UNPREPARED 34
#define TIMERR_NOCANDO 97
#define WAVE_FORMAT_QUERY 0x1
#define CALLBACK_TYPEMASK 0x70000
#define CALLBACK_FUNCTION 0x30000
#define WHDR_DONE 0x1
#define WHDR_PREPARED 0x2
#define WHDR_INQUEUE 0x10
#define MM_WOM_OPEN 0x3BB
#define MM_WOM_CLOSE 0x3BC
#define MM_WOM_DONE 0x3BD
#define MM_WIM_OPEN 0x3BE
#define MM_WIM_CLOSE 0x3BF
#define MM_WIM_DATA 0x3C0

typedef struct wavehdr_tag {
    char *lpData;
    uint32_t dwBufferLength, dwBytesRecorded;
    uintptr_t dwUser;
    uint32_t dwFlags, dwLoops;
    struct wavehdr_tag *lpNext; /* driver use: the device's queue */
    uintptr_t reserved;
} WAVEHDR;

typedef struct __attribute__((packed)) {
    uint16_t wFormatTag, nChannels;
    uint32_t nSamplesPerSec, nAvgBytesPerSec;
    uint16_t nBlockAlign, wBitsPerSample, cbSize;
} WAVEFORMATEX;

typedef void (*WaveProc)(void *dev, uint32_t msg, uintptr_t inst, uintptr_t p1, uintptr_t p2);

typedef struct {
    pthread_mutex_t mu;
    pthread_cond_t cv;
    pthread_t th;
    int input, running, closing;
    uint32_t rate, bits, align;
    WaveProc proc;
    uintptr_t inst;
    WAVEHDR *head, *tail, *cur; /* cur: the buffer under way */
    unsigned gen;           /* changes when reset or stop takes the queue */
    struct timespec clock;  /* when the last buffer ended */
    struct timespec since;  /* when the head buffer started */
} Device;

uint32_t timeBeginPeriod(uint32_t ms) { return ms ? 0 : TIMERR_NOCANDO; }
uint32_t timeEndPeriod(uint32_t ms) { return ms ? 0 : TIMERR_NOCANDO; }

static int64_t ns(const struct timespec *t) { return (int64_t)t->tv_sec * 1000000000 + t->tv_nsec; }
static struct timespec at(int64_t n) { struct timespec t = { n / 1000000000, n % 1000000000 }; return t; }

static void notify(Device *d, uint32_t msg, WAVEHDR *h)
{
    if (d->proc)
        d->proc(d, msg, d->inst, (uintptr_t)h, 0);
}

/* Marks the head buffer done with n bytes (silence when recording); returns it. Lock held. */
static WAVEHDR *pop(Device *d, uint32_t n)
{
    WAVEHDR *h = d->head;
    if (!(d->head = h->lpNext))
        d->tail = NULL;
    h->lpNext = NULL;
    if (d->input) {
        memset(h->lpData, d->bits == 8 ? 0x80 : 0, n);
        h->dwBytesRecorded = n;
    }
    h->dwFlags = (h->dwFlags & ~WHDR_INQUEUE) | WHDR_DONE;
    return h;
}

static void *run(void *arg)
{
    Device *d = arg;
    pthread_mutex_lock(&d->mu);
    while (!d->closing) {
        if (!d->head || !d->running) {
            pthread_cond_wait(&d->cv, &d->mu);
            continue;
        }
        struct timespec now;
        clock_gettime(CLOCK_MONOTONIC, &now);
        if (ns(&d->clock) < ns(&now)) /* an empty queue let the clock stop */
            d->clock = now;
        d->since = d->clock;
        unsigned gen = d->gen;
        WAVEHDR *h = d->cur = d->head;
        struct timespec end = at(ns(&d->clock) + (int64_t)h->dwBufferLength * 1000000000 / d->rate);
        while (!d->closing && d->gen == gen && pthread_cond_timedwait(&d->cv, &d->mu, &end) == 0)
            ;
        if (d->closing || d->gen != gen)
            continue;
        d->clock = end;
        d->cur = NULL;
        pop(d, h->dwBufferLength);
        pthread_mutex_unlock(&d->mu);
        notify(d, d->input ? MM_WIM_DATA : MM_WOM_DONE, h);
        pthread_mutex_lock(&d->mu);
    }
    pthread_mutex_unlock(&d->mu);
    return NULL;
}

static uint32_t open_dev(Device **out, uint32_t id, const WAVEFORMATEX *fmt, uintptr_t cb,
                         uintptr_t inst, uint32_t flags, int input)
{
    if (id != 0 && id != 0xFFFFFFFFu)
        return MMSYSERR_BADDEVICEID;
    if (!fmt || !fmt->nAvgBytesPerSec)
        return WAVERR_BADFORMAT;
    if (flags & WAVE_FORMAT_QUERY)
        return MMSYSERR_NOERROR;
    if ((flags & CALLBACK_TYPEMASK) && (flags & CALLBACK_TYPEMASK) != CALLBACK_FUNCTION)
        return MMSYSERR_NOTSUPPORTED;
    if (!out)
        return MMSYSERR_INVALPARAM;
    Device *d = calloc(1, sizeof *d);
    if (!d)
        return MMSYSERR_NOMEM;
    pthread_condattr_t ca;
    pthread_condattr_init(&ca);
    pthread_condattr_setclock(&ca, CLOCK_MONOTONIC);
    pthread_cond_init(&d->cv, &ca);
    pthread_condattr_destroy(&ca);
    pthread_mutex_init(&d->mu, NULL);
    d->input = input;
    d->running = !input; /* output plays at once, input waits for waveInStart */
    d->rate = fmt->nAvgBytesPerSec;
    d->bits = fmt->wBitsPerSample;
    d->align = fmt->nBlockAlign ? fmt->nBlockAlign : 1;
    d->proc = (flags & CALLBACK_TYPEMASK) ? (WaveProc)cb : NULL;
    d->inst = inst;
    if (pthread_create(&d->th, NULL, run, d) != 0) {
        free(d);
        return MMSYSERR_NOMEM;
    }
    *out = d;
    notify(d, input ? MM_WIM_OPEN : MM_WOM_OPEN, NULL);
    return MMSYSERR_NOERROR;
}

static uint32_t prepare(Device *d, WAVEHDR *h, int on)
{
    if (!d || !h)
        return d ? MMSYSERR_INVALPARAM : MMSYSERR_INVALHANDLE;
    if (!on && (h->dwFlags & WHDR_INQUEUE))
        return WAVERR_STILLPLAYING;
    h->dwFlags = on ? (h->dwFlags | WHDR_PREPARED) : (h->dwFlags & ~WHDR_PREPARED);
    return MMSYSERR_NOERROR;
}

static uint32_t queue(Device *d, WAVEHDR *h)
{
    if (!d || !h)
        return d ? MMSYSERR_INVALPARAM : MMSYSERR_INVALHANDLE;
    if (!(h->dwFlags & WHDR_PREPARED))
        return WAVERR_UNPREPARED;
    pthread_mutex_lock(&d->mu);
    h->dwFlags = (h->dwFlags & ~WHDR_DONE) | WHDR_INQUEUE;
    h->dwBytesRecorded = 0;
    h->lpNext = NULL;
    if (d->tail)
        d->tail->lpNext = h;
    else
        d->head = h;
    d->tail = h;
    pthread_cond_broadcast(&d->cv);
    pthread_mutex_unlock(&d->mu);
    return MMSYSERR_NOERROR;
}

/* Returns queued buffers done at once: the one under way (a recording keeps what it holds so far)
   and, when all is set, the rest too; the device then runs or stays stopped. */
static uint32_t reset(Device *d, int all, int running)
{
    if (!d)
        return MMSYSERR_INVALHANDLE;
    pthread_mutex_lock(&d->mu);
    WAVEHDR *done = NULL, **last = &done;
    struct timespec now;
    clock_gettime(CLOCK_MONOTONIC, &now);
    if (d->head && (all || d->running)) {
        int64_t n = d->cur == d->head ? (ns(&now) - ns(&d->since)) * d->rate / 1000000000 : 0;
        n = n < 0 ? 0 : n > d->head->dwBufferLength ? d->head->dwBufferLength : n;
        *last = pop(d, (uint32_t)(n - n % d->align));
        last = &(*last)->lpNext;
        while (all && d->head) {
            *last = pop(d, 0);
            last = &(*last)->lpNext;
        }
    }
    d->cur = NULL;
    d->gen++;
    d->running = running;
    d->clock = now;
    pthread_cond_broadcast(&d->cv);
    pthread_mutex_unlock(&d->mu);
    while (done) {
        WAVEHDR *h = done;
        done = h->lpNext;
        h->lpNext = NULL;
        notify(d, d->input ? MM_WIM_DATA : MM_WOM_DONE, h);
    }
    return MMSYSERR_NOERROR;
}

static uint32_t close_dev(Device *d)
{
    if (!d)
        return MMSYSERR_INVALHANDLE;
    pthread_mutex_lock(&d->mu);
    if (d->head) {
        pthread_mutex_unlock(&d->mu);
        return WAVERR_STILLPLAYING;
    }
    d->closing = 1;
    pthread_cond_broadcast(&d->cv);
    pthread_mutex_unlock(&d->mu);
    pthread_join(d->th, NULL);
    notify(d, d->input ? MM_WIM_CLOSE : MM_WOM_CLOSE, NULL);
    pthread_cond_destroy(&d->cv);
    pthread_mutex_destroy(&d->mu);
    free(d);
    return MMSYSERR_NOERROR;
}

uint32_t waveOutGetNumDevs(void) { return 1; }
uint32_t waveOutOpen(Device **d, uint32_t id, const WAVEFORMATEX *fmt, uintptr_t cb, uintptr_t inst, uint32_t flags)
{
    return open_dev(d, id, fmt, cb, inst, flags, 0);
}
uint32_t waveOutPrepareHeader(Device *d, WAVEHDR *h, uint32_t size) { (void)size; return prepare(d, h, 1); }
uint32_t waveOutUnprepareHeader(Device *d, WAVEHDR *h, uint32_t size) { (void)size; return prepare(d, h, 0); }
uint32_t waveOutWrite(Device *d, WAVEHDR *h, uint32_t size) { (void)size; return queue(d, h); }
uint32_t waveOutReset(Device *d) { return reset(d, 1, 1); }
uint32_t waveOutClose(Device *d) { return close_dev(d); }

uint32_t waveInGetNumDevs(void) { return 1; }
uint32_t waveInOpen(Device **d, uint32_t id, const WAVEFORMATEX *fmt, uintptr_t cb, uintptr_t inst, uint32_t flags)
{
    return open_dev(d, id, fmt, cb, inst, flags, 1);
}
uint32_t waveInPrepareHeader(Device *d, WAVEHDR *h, uint32_t size) { (void)size; return prepare(d, h, 1); }
uint32_t waveInUnprepareHeader(Device *d, WAVEHDR *h, uint32_t size) { (void)size; return prepare(d, h, 0); }
uint32_t waveInAddBuffer(Device *d, WAVEHDR *h, uint32_t size) { (void)size; return queue(d, h); }
uint32_t waveInStart(Device *d)
{
    if (!d)
        return MMSYSERR_INVALHANDLE;
    pthread_mutex_lock(&d->mu);
    if (!d->running) {
        d->running = 1;
        clock_gettime(CLOCK_MONOTONIC, &d->clock);
        pthread_cond_broadcast(&d->cv);
    }
    pthread_mutex_unlock(&d->mu);
    return MMSYSERR_NOERROR;
}
uint32_t waveInStop(Device *d) { return reset(d, 0, 0); }
uint32_t waveInReset(Device *d) { return reset(d, 1, 0); }
uint32_t waveInClose(Device *d) { return close_dev(d); }
