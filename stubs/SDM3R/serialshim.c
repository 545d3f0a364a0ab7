/*
 * LD_PRELOAD shim that gives a pseudo-terminal what a USB serial adapter has, so that Mono's
 * SerialPort can open the SDM-3R stand-in's port: the modem-line ioctls (RTS, DTR), which a pty
 * answers with ENOTTY, succeed against bits kept here, and the parity setting, which a pty drops
 * (glibc's tcsetattr then answers EINVAL), is kept here and read back. On a real serial port the
 * calls succeed and nothing is changed.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <termios.h>

#define MAX_FD 1024
#define PARITY_BITS (PARENB | PARODD)

static int modem_lines[MAX_FD];
static tcflag_t kept_parity[MAX_FD];

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, void *);
    va_list ap;
    void *arg;
    int result;

    va_start(ap, request);
    arg = va_arg(ap, void *);
    va_end(ap);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");

    result = real_ioctl(fd, request, arg);
    if (result == -1 && errno == ENOTTY && fd >= 0 && fd < MAX_FD) {
        switch (request) {
        case TIOCMGET: *(int *)arg = modem_lines[fd]; return 0;
        case TIOCMSET: modem_lines[fd] = *(int *)arg; return 0;
        case TIOCMBIS: modem_lines[fd] |= *(int *)arg; return 0;
        case TIOCMBIC: modem_lines[fd] &= ~*(int *)arg; return 0;
        }
    }
    return result;
}

static int real_tcgetattr(int fd, struct termios *t)
{
    static int (*real)(int, struct termios *);

    if (!real)
        real = (int (*)(int, struct termios *))dlsym(RTLD_NEXT, "tcgetattr");
    return real(fd, t);
}

int tcgetattr(int fd, struct termios *t)
{
    int result = real_tcgetattr(fd, t);

    if (result == 0 && fd >= 0 && fd < MAX_FD)
        t->c_cflag |= kept_parity[fd];
    return result;
}

int tcsetattr(int fd, int action, const struct termios *t)
{
    static int (*real_tcsetattr)(int, int, const struct termios *);
    struct termios applied = *t;
    int result;

    if (!real_tcsetattr)
        real_tcsetattr = (int (*)(int, int, const struct termios *))dlsym(RTLD_NEXT, "tcsetattr");

    result = real_tcsetattr(fd, action, t);
    if (result == -1 && errno == EINVAL && (t->c_cflag & PARENB)) {
        applied.c_cflag &= ~PARITY_BITS;
        result = real_tcsetattr(fd, action, &applied);
    }
    /* Whatever parity the device did not take is kept for tcgetattr to report. */
    if (result == 0 && fd >= 0 && fd < MAX_FD && real_tcgetattr(fd, &applied) == 0)
        kept_parity[fd] = t->c_cflag & PARITY_BITS & ~applied.c_cflag;
    return result;
}
