/* Stand-in for a serial port's modem lines on a pty: an LD_PRELOAD library for Mono's
 * System.IO.Ports.SerialPort, which calls ioctl TIOCMGET/TIOCMSET/TIOCMBIS/TIOCMBIC when it opens
 * a port and sets DTR and RTS; a pty refuses these (ENOTTY). Where the real ioctl refuses one of
 * them on a terminal, this answers it with success, keeping the lines set and reading DSR, CTS and
 * CD on; every other ioctl goes to the real one (dlsym RTLD_NEXT).
 * Built by stubs/build.sh: gcc -shared -fPIC -o bin/libptyioctl.so ptyioctl.c -ldl
 * Use: LD_PRELOAD=stubs/Sensors1130/bin/libptyioctl.so mono Program.exe */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <unistd.h>

static int modem_lines = TIOCM_DTR | TIOCM_RTS;

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list ap;
    va_start(ap, request);
    void *arg = va_arg(ap, void *);
    va_end(ap);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");

    int result = real_ioctl(fd, request, arg);
    if (result == 0 || (request != TIOCMGET && request != TIOCMSET && request != TIOCMBIS && request != TIOCMBIC))
        return result;
    int error = errno;
    if ((error != ENOTTY && error != EINVAL) || !isatty(fd)) {
        errno = error;
        return result;
    }
    int bits = *(int *)arg;
    if (request == TIOCMGET)
        *(int *)arg = modem_lines | TIOCM_DSR | TIOCM_CTS | TIOCM_CAR;
    else if (request == TIOCMSET)
        modem_lines = bits;
    else if (request == TIOCMBIS)
        modem_lines |= bits;
    else
        modem_lines &= ~bits;
    return 0;
}
