/* Stand-in for the modem-control lines of a serial port: an LD_PRELOAD library that lets Mono's
   SerialPort.Open work on a pseudo-terminal (socat pty pair). A pty has no DTR/RTS lines, so the
   modem-line ioctls fail there with ENOTTY; for a terminal this library keeps the line state
   itself and answers them. Every other call goes to the C library unchanged.
   Build: gcc -shared -fPIC -O2 -o libptyshim.so ptyshim.c -ldl
   Use:   LD_PRELOAD=/path/to/libptyshim.so mono Program.exe */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <termios.h>
#include <unistd.h>

static int lines = TIOCM_DTR | TIOCM_RTS | TIOCM_CTS | TIOCM_DSR | TIOCM_CD;

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list args;
    void *arg;
    va_start(args, request);
    arg = va_arg(args, void *);
    va_end(args);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");

    int result = real_ioctl(fd, request, arg);
    int error = errno;
    if (result == 0 || (error != ENOTTY && error != EINVAL) || !isatty(fd)) {
        errno = error;
        return result;
    }
    switch (request) {
    case TIOCMGET: *(int *)arg = lines; return 0;
    case TIOCMSET: lines = *(int *)arg; return 0;
    case TIOCMBIS: lines |= *(int *)arg; return 0;
    case TIOCMBIC: lines &= ~*(int *)arg; return 0;
    case TIOCSBRK: case TIOCCBRK: return 0;
    default: errno = error; return result;
    }
}
