/* Stand-in for the Windows kernel32.dll on Linux: only the functions that the project's jobs call. */
#include <stdint.h>
#include <unistd.h>

/* BOOL FlushFileBuffers(HANDLE). Mono's file handle is not a Unix descriptor, so every written
   file buffer is forced to disk, which includes this file's. */
int FlushFileBuffers(intptr_t handle)
{
    (void)handle;
    sync();
    return 1;
}
