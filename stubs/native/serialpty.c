/* Stand-in for Mono's libMonoPosixHelper.so as System.IO.Ports uses it: it links the real library,
   so every function comes from there except set_signal. Mono 6.8's set_signal fails on a
   pseudo-terminal (the serial watchdog stand-in's port), where Linux 5.13 and later answer the
   modem-line ioctl with ENOTTY; this one takes that (and EINVAL) as done, as later Mono does.
   CTxUsbWatchDog points Mono's MonoPosixHelper at this library when it finds it. */
#include <errno.h>
#include <sys/ioctl.h>

/* Mono's SerialSignal: Cd 1, Cts 2, Dsr 4, Dtr 8, Rts 16. Returns 1 on success, -1 on error. */
int set_signal(int fd, int signal, int value)
{
    int line = signal == 1 ? TIOCM_CAR : signal == 2 ? TIOCM_CTS : signal == 4 ? TIOCM_DSR
             : signal == 8 ? TIOCM_DTR : signal == 16 ? TIOCM_RTS : 0;
    int lines;
    if (ioctl(fd, TIOCMGET, &lines) == -1)
        return (errno == ENOTTY || errno == EINVAL) ? 1 : -1;
    if (((lines & line) != 0) == (value != 0))
        return 1;
    lines = value ? (lines | line) : (lines & ~line);
    return ioctl(fd, TIOCMSET, &lines) == -1 ? -1 : 1;
}
