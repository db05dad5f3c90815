/*
 * Stand-in for a serial line's control lines, loaded with LD_PRELOAD. Mono's SerialPort reads and
 * sets the modem-control lines (TIOCMGET, TIOCMSET, TIOCMBIS, TIOCMBIC) when it opens a port; a
 * pseudo-terminal, which socat gives the station stand-in, has none and answers ENOTTY, so the
 * port would not open. On a pseudo-terminal this library answers those four itself: it keeps the
 * lines that were set and reports DSR, CTS and carrier as present. Every other call, and every
 * other device, goes to the real ioctl.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <sys/stat.h>
#include <sys/sysmacros.h>

static int lines = TIOCM_DTR | TIOCM_RTS;

static int is_pty(int fd)
{
    struct stat st;
    /* Unix98 pseudo-terminal slaves have the majors 136 to 143. */
    return fstat(fd, &st) == 0 && S_ISCHR(st.st_mode) && major(st.st_rdev) >= 136 && major(st.st_rdev) <= 143;
}

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real)(int, unsigned long, ...);
    va_list ap;
    va_start(ap, request);
    void *arg = va_arg(ap, void *);
    va_end(ap);
    if (!real)
        real = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");

    if ((request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC) && is_pty(fd)) {
        int *bits = (int *)arg;
        switch (request) {
        case TIOCMGET: *bits = lines | TIOCM_DSR | TIOCM_CTS | TIOCM_CAR; break;
        case TIOCMSET: lines = *bits; break;
        case TIOCMBIS: lines |= *bits; break;
        case TIOCMBIC: lines &= ~*bits; break;
        }
        return 0;
    }
    return real(fd, request, arg);
}
