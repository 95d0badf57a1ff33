/* Stand-in for the Windows kernel32.dll on Linux: only the functions that the project's jobs call.
   The performance counter runs on the monotonic clock in 100 ns ticks (10 MHz, as on current
   Windows). */
#include <stdint.h>
#include <time.h>
#include <unistd.h>

/* BOOL FlushFileBuffers(HANDLE). Mono's file handle is not a Unix descriptor, so every written
   file buffer is forced to disk, which includes this file's. */
int FlushFileBuffers(intptr_t handle)
{
    (void)handle;
    sync();
    return 1;
}

/* BOOL QueryPerformanceFrequency(LARGE_INTEGER *): ticks per second. */
int QueryPerformanceFrequency(int64_t *freq)
{
    *freq = 10000000;
    return 1;
}

/* BOOL QueryPerformanceCounter(LARGE_INTEGER *): ticks since an arbitrary start. */
int QueryPerformanceCounter(int64_t *count)
{
    struct timespec ts;
    if (clock_gettime(CLOCK_MONOTONIC, &ts) != 0)
        return 0;
    *count = (int64_t)ts.tv_sec * 10000000 + ts.tv_nsec / 100;
    return 1;
}
