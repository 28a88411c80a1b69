/* Stand-in for a serial port's modem lines on a pseudo terminal: an LD_PRELOAD library for Mono's SerialPort.
   A pty (a socat pair) refuses the modem-line ioctls (TIOCMGET, TIOCMSET, TIOCMBIS, TIOCMBIC, break) with ENOTTY
   or EINVAL; this library answers them from a per-descriptor copy of the lines, DTR/RTS/CTS/DSR/CD up at first. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <termios.h>

static int lines[4096];
static unsigned char known[4096];

int ioctl(int fd, unsigned long req, ...)
{
    static int (*real)(int, unsigned long, void *);
    va_list ap;
    void *arg;
    int rc, *bits = 0;
    va_start(ap, req);
    arg = va_arg(ap, void *);
    va_end(ap);
    if (!real) real = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");
    rc = real(fd, req, arg);
    if (rc != -1 || (errno != ENOTTY && errno != EINVAL) || fd < 0 || fd >= 4096) return rc;
    if (!known[fd]) { lines[fd] = TIOCM_DTR | TIOCM_RTS | TIOCM_CTS | TIOCM_DSR | TIOCM_CD; known[fd] = 1; }
    bits = arg;
    switch (req) {
    case TIOCMGET: *bits = lines[fd]; return 0;
    case TIOCMSET: lines[fd] = *bits; return 0;
    case TIOCMBIS: lines[fd] |= *bits; return 0;
    case TIOCMBIC: lines[fd] &= ~*bits; return 0;
    case TIOCSBRK: case TIOCCBRK: return 0;
    }
    return rc;
}
