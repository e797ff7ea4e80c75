/* Run plumbing for the receiver stand-in, not program code. Mono's SerialPort.Open sets DTR and
 * RTS, and this kernel answers those modem-line calls on a pseudo-terminal with ENOTTY, which
 * Mono takes as failure. Preloaded (LD_PRELOAD), this answers TIOCMGET, TIOCMSET, TIOCMBIS and
 * TIOCMBIC from a kept value when the real call fails with ENOTTY. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

static int lines;

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real)(int, unsigned long, ...);
    va_list ap;
    va_start(ap, request);
    void *arg = va_arg(ap, void *);
    va_end(ap);
    if (!real)
        real = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    int r = real(fd, request, arg);
    if (r == -1 && errno == ENOTTY && arg) {
        int *v = arg;
        switch (request) {
        case TIOCMGET: *v = lines; return 0;
        case TIOCMSET: lines = *v; return 0;
        case TIOCMBIS: lines |= *v; return 0;
        case TIOCMBIC: lines &= ~*v; return 0;
        }
    }
    return r;
}
