/*
 * 代役 (stand-in): ハンディーターミナルの通信ポートの モデム信号線.
 * The handheld terminal's serial port is played by a pseudo-terminal from socat. Mono's
 * SerialPort.Open sets DTR and RTS through ioctl TIOCMGET/TIOCMSET, which a pty refuses with
 * ENOTTY ("Inappropriate ioctl for device"). Loaded with LD_PRELOAD, this library answers those
 * modem-line requests for a terminal device from its own copy of the lines, and passes every
 * other call on to the real ioctl.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <unistd.h>

static int modem_lines = TIOCM_DSR | TIOCM_CTS | TIOCM_CD;

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list ap;
    void *arg;
    int rc;

    va_start(ap, request);
    arg = va_arg(ap, void *);
    va_end(ap);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    rc = real_ioctl(fd, request, arg);
    if (rc == -1 && errno == ENOTTY && isatty(fd)) {
        switch (request) {
        case TIOCMGET: *(int *)arg = modem_lines; return 0;
        case TIOCMSET: modem_lines = *(int *)arg; return 0;
        case TIOCMBIS: modem_lines |= *(int *)arg; return 0;
        case TIOCMBIC: modem_lines &= ~*(int *)arg; return 0;
        }
        errno = ENOTTY;
    }
    return rc;
}
