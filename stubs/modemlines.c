/* Stand-in for the modem lines of the USB serial cable, preloaded (LD_PRELOAD) into the
 * program's process. The board stand-in gives the program a pseudo-terminal as its COM port,
 * and Linux refuses the modem-line ioctls (TIOCMGET, TIOCMSET, TIOCMBIS, TIOCMBIC) on it with
 * ENOTTY, so Mono's SerialPort.Open and DtrEnable would throw. This keeps those bits per
 * descriptor instead. It is C, not Visual Basic, because it must sit inside the program's own
 * process in front of libc's ioctl. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

static int bits[1024];

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list ap;
    va_start(ap, request);
    int *arg = va_arg(ap, int *);
    va_end(ap);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    int rc = real_ioctl(fd, request, arg);
    if (rc != -1 || errno != ENOTTY || fd < 0 || fd >= 1024)
        return rc;
    switch (request) {
    case TIOCMGET: *arg = bits[fd]; return 0;
    case TIOCMSET: bits[fd] = *arg; return 0;
    case TIOCMBIS: bits[fd] |= *arg; return 0;
    case TIOCMBIC: bits[fd] &= ~*arg; return 0;
    }
    return rc;
}
