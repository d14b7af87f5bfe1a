/* Stand-in piece of the serial cable (stubs/): an LD_PRELOAD shim for a pseudo-terminal.
 * Mono's SerialPort.Open sets RTS/DTR through modem-control ioctls that a pty refuses with ENOTTY.
 * This lets TIOCMGET/TIOCMSET/TIOCMBIS/TIOCMBIC succeed on such a descriptor (TIOCMGET reports 0);
 * every other call goes to the real ioctl unchanged.
 * An output flush (SerialPort.DiscardOutBuffer) on a pty would throw away written bytes that the far
 * end has not read yet; on a real port they have left by then, so this keeps them. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <termios.h>

static int (*real_ioctl)(int, unsigned long, void *);

int ioctl(int fd, unsigned long request, ...)
{
    va_list ap;
    void *arg;
    int result;

    va_start(ap, request);
    arg = va_arg(ap, void *);
    va_end(ap);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");
    result = real_ioctl(fd, request, arg);
    if (result == -1 && errno == ENOTTY &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET && arg)
            *(int *)arg = 0;
        return 0;
    }
    return result;
}

int tcflush(int fd, int queue_selector)
{
    static int (*real_tcflush)(int, int);
    int bits;

    if (!real_tcflush)
        real_tcflush = (int (*)(int, int))dlsym(RTLD_NEXT, "tcflush");
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");
    if (queue_selector != TCIFLUSH && real_ioctl(fd, TIOCMGET, &bits) == -1 && errno == ENOTTY) {
        if (queue_selector == TCOFLUSH)
            return 0;
        queue_selector = TCIFLUSH;
    }
    return real_tcflush(fd, queue_selector);
}
