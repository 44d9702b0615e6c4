/* Stand-in for a serial cable's modem lines (LD_PRELOAD library).
 * A pseudo-terminal has no DTR, RTS or DSR, and refuses the ioctls Mono's SerialPort uses to set
 * and read them. Where the real ioctl refuses TIOCMBIS, TIOCMBIC, TIOCMSET or TIOCMGET, this keeps
 * the lines itself: DTR and RTS as last set, and DSR, CTS and CD held high, as by a handset that
 * is connected and powered. Every other call goes to the real ioctl.
 * It also stands in for the Windows serial driver's read of what is pending: Mono's SerialPort
 * waits with an endless poll before every read, even one of 0 bytes (ReadExisting with nothing
 * pending), where Windows returns at once. An endless poll for input on a pseudo-terminal
 * therefore reports it readable at once; a read of 0 bytes returns 0 and a longer read still
 * waits for data in the blocking read. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <poll.h>
#include <stdlib.h>
#include <string.h>
#include <sys/ioctl.h>
#include <unistd.h>

static int lines = 0;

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
    if (result == 0 || (errno != ENOTTY && errno != EINVAL))
        return result;
    switch (request) {
    case TIOCMBIS: lines |= *(int *)arg; return 0;
    case TIOCMBIC: lines &= ~*(int *)arg; return 0;
    case TIOCMSET: lines = *(int *)arg; return 0;
    case TIOCMGET: *(int *)arg = lines | TIOCM_DSR | TIOCM_CTS | TIOCM_CD; return 0;
    }
    return result;
}

int poll(struct pollfd *fds, nfds_t nfds, int timeout)
{
    static int (*real_poll)(struct pollfd *, nfds_t, int);
    const char *name;

    if (!real_poll)
        real_poll = (int (*)(struct pollfd *, nfds_t, int))dlsym(RTLD_NEXT, "poll");
    if (nfds == 1 && timeout < 0 && fds[0].events == POLLIN && isatty(fds[0].fd)
        && (name = ttyname(fds[0].fd)) != NULL && strncmp(name, "/dev/pts/", 9) == 0) {
        fds[0].revents = POLLIN;
        return 1;
    }
    return real_poll(fds, nfds, timeout);
}
