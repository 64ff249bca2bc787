/*
 * Stand-in for the serial port's modem lines (DTR, RTS, CTS, DSR...) for this project's tests and runs.
 *
 * The meter stand-in (meter.py) serves the optical probe on a pseudo-terminal. Mono's SerialPort sets
 * DTR/RTS when it opens a port, and a pty has no modem lines: ioctl TIOCMGET/TIOCMSET/TIOCMBIS/TIOCMBIC
 * fail there with ENOTTY (or EINVAL), so Open() fails. Loaded with LD_PRELOAD, this library lets those
 * four requests succeed on a terminal that lacks modem lines, keeping the line state per descriptor.
 * Every other ioctl, and these on a real serial port, go to the C library unchanged.
 *
 * Build: gcc -shared -fPIC -o ttyshim.so ttyshim.c -ldl
 * Use:   LD_PRELOAD=/path/to/ttyshim.so MONO_IOMAP=all mono program.exe
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <termios.h>
#include <unistd.h>

#define MAXFD 1024
static int lines[MAXFD];   /* modem-line bits last set on each descriptor */

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list ap;
    void *arg;
    int rc, err, *bits;

    va_start(ap, request);
    arg = va_arg(ap, void *);
    va_end(ap);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");

    rc = real_ioctl(fd, request, arg);
    if (rc == 0 || fd < 0 || fd >= MAXFD)
        return rc;
    err = errno;
    if ((err != ENOTTY && err != EINVAL) || !isatty(fd)) {
        errno = err;
        return rc;
    }
    bits = (int *)arg;
    switch (request) {
    case TIOCMGET: *bits = lines[fd] | TIOCM_CTS | TIOCM_DSR | TIOCM_CD; return 0;
    case TIOCMSET: lines[fd] = *bits; return 0;
    case TIOCMBIS: lines[fd] |= *bits; return 0;
    case TIOCMBIC: lines[fd] &= ~*bits; return 0;
    }
    errno = err;
    return rc;
}
