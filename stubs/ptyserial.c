/*
 * Stand-in for a serial port's modem lines, preloaded (LD_PRELOAD) under Mono so that
 * System.IO.Ports.SerialPort opens a pseudo-terminal. A pty has no DTR, RTS, CTS, DSR, CD or RI:
 * when the real ioctl fails there with ENOTTY or EINVAL, TIOCMGET, TIOCMSET, TIOCMBIS and
 * TIOCMBIC are answered from a value kept for each descriptor. Every other call goes to the
 * real ioctl.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <stddef.h>
#include <sys/ioctl.h>

#define MAX_DESCRIPTORS 4096

static int modem_lines[MAX_DESCRIPTORS];

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list args;
    void *arg;
    int result;
    int *value;

    va_start(args, request);
    arg = va_arg(args, void *);
    va_end(args);
    if (real_ioctl == NULL)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    result = real_ioctl(fd, request, arg);
    if (result == -1 && (errno == ENOTTY || errno == EINVAL) && fd >= 0 && fd < MAX_DESCRIPTORS) {
        value = arg;
        switch (request) {
        case TIOCMGET:
            *value = modem_lines[fd];
            return 0;
        case TIOCMSET:
            modem_lines[fd] = *value;
            return 0;
        case TIOCMBIS:
            modem_lines[fd] |= *value;
            return 0;
        case TIOCMBIC:
            modem_lines[fd] &= ~*value;
            return 0;
        }
    }
    return result;
}
