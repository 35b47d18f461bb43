/* Stand-in for the modem lines of a serial port, for Mono on a pty pair: a pseudo-terminal has no
   modem lines, so SerialPort.Open fails when it sets DTR/RTS. Loaded by LD_PRELOAD, this answers the
   four modem-line ioctls that fail with ENOTTY from a stored mask; every other call goes through.
   Build: gcc -shared -fPIC -o libptyshim.so ptyshim.c -ldl */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

static int lines = TIOCM_DTR | TIOCM_RTS | TIOCM_CTS | TIOCM_DSR | TIOCM_CD;

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real)(int, unsigned long, ...);
    va_list ap;
    va_start(ap, request);
    void *arg = va_arg(ap, void *);
    va_end(ap);
    if (!real)
        real = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    int result = real(fd, request, arg);
    if (result == -1 && errno == ENOTTY && arg) {
        int *mask = arg;
        switch (request) {
        case TIOCMGET: *mask = lines; return 0;
        case TIOCMSET: lines = *mask; return 0;
        case TIOCMBIS: lines |= *mask; return 0;
        case TIOCMBIC: lines &= ~*mask; return 0;
        }
    }
    return result;
}
