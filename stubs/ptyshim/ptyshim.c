/*
 * LD_PRELOAD shim for the device stand-ins: a pseudo-terminal has no modem lines, so the ioctls
 * that Mono's SerialPort uses to set and read DTR/RTS fail there ("Inappropriate ioctl for
 * device") and Open throws. This lets those modem-line ioctls succeed on a terminal that refuses
 * them; every other call goes to the real ioctl unchanged.
 * A pseudo-terminal has no parity either: Linux keeps PARENB cleared on it, and glibc's
 * tcsetattr then fails with EINVAL although it set everything else, so an Open with parity
 * (UABus uses 8E1) fails from the second open of the same pty on. On a pty that failure is
 * reported as success.
 * Build: gcc -shared -fPIC -o libptyshim.so ptyshim.c -ldl
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <string.h>
#include <sys/ioctl.h>
#include <termios.h>
#include <unistd.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list ap;
    void *arg;
    int ret;

    va_start(ap, request);
    arg = va_arg(ap, void *);
    va_end(ap);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    ret = real_ioctl(fd, request, arg);
    if (ret < 0 && (errno == ENOTTY || errno == EINVAL) &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET && arg)
            *(int *)arg = TIOCM_DSR | TIOCM_CTS | TIOCM_CAR;
        errno = 0;
        ret = 0;
    }
    return ret;
}

int tcsetattr(int fd, int optional_actions, const struct termios *termios_p)
{
    static int (*real_tcsetattr)(int, int, const struct termios *);
    const char *name;
    int ret;

    if (!real_tcsetattr)
        real_tcsetattr = (int (*)(int, int, const struct termios *))dlsym(RTLD_NEXT, "tcsetattr");
    ret = real_tcsetattr(fd, optional_actions, termios_p);
    if (ret < 0 && errno == EINVAL && (termios_p->c_cflag & PARENB) &&
        (name = ttyname(fd)) != NULL && strncmp(name, "/dev/pts/", 9) == 0) {
        errno = 0;
        ret = 0;
    }
    return ret;
}
