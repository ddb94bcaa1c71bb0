/*
 * ptyshim: stands in for a serial port's modem lines on a pseudo-terminal.
 * Loaded with LD_PRELOAD into Mono. Mono's SerialPort.Open sets DTR/RTS with the
 * modem-line ioctls, which a pty answers with ENOTTY, so the open fails. This wraps
 * ioctl: for TIOCMGET, TIOCMSET, TIOCMBIS and TIOCMBIC it calls the real ioctl, and
 * when that fails with ENOTTY it returns 0 instead (TIOCMGET reports DSR, CTS and CD).
 * Build: gcc -shared -fPIC -o ptyshim.so ptyshim.c -ldl
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <stddef.h>
#include <sys/ioctl.h>
#include <termios.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list ap;
    void *arg;
    int rc;

    va_start(ap, request);
    arg = va_arg(ap, void *);
    va_end(ap);
    if (real_ioctl == NULL)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    rc = real_ioctl(fd, request, arg);
    if (rc == -1 && errno == ENOTTY &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET && arg != NULL)
            *(int *)arg = TIOCM_DSR | TIOCM_CTS | TIOCM_CD;
        return 0;
    }
    return rc;
}
