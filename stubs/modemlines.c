/*
 * Stand-in for the fiscal printer's modem lines (DTR/RTS/CTS/DSR/CD).
 * Preloaded with LD_PRELOAD so that Mono's SerialPort can open a pseudo-terminal in place of
 * the real COM port: a pseudo-terminal refuses the modem-line ioctls, so when one of them fails
 * this reports success, and a read of the lines shows CTS, DSR and CD up. Every other ioctl is
 * passed to the real one unchanged.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, void *);
    va_list args;
    void *arg;
    int result;

    va_start(args, request);
    arg = va_arg(args, void *);
    va_end(args);

    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");

    result = real_ioctl(fd, request, arg);
    if (result == -1 && (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET && arg)
            *(int *)arg = TIOCM_CTS | TIOCM_DSR | TIOCM_CD;
        return 0;
    }
    return result;
}
