/*
 * Part of the base stand-in: lets Mono's SerialPort open a pseudo-terminal. SerialPort sets the
 * modem lines (DTR, RTS) through TIOCMGET, TIOCMSET, TIOCMBIS and TIOCMBIC, which a pty refuses
 * with ENOTTY. Loaded with LD_PRELOAD, this makes those four calls succeed on a pty, reporting
 * no modem line set; every other call, and these on a real serial port, go to the C library.
 * Build: gcc -shared -fPIC -o libptyioctl.so ptyioctl.c -ldl
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list args;
    void *argument;
    int result;

    va_start(args, request);
    argument = va_arg(args, void *);
    va_end(args);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");

    result = real_ioctl(fd, request, argument);
    if (result == -1 && errno == ENOTTY &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET)
            *(int *)argument = 0;
        return 0;
    }
    return result;
}
