/* Stand-in help for the stand-in modem, not part of the component: a preload library that lets
   Mono's SerialPort run on the stand-in's pseudo-terminal. Load it with LD_PRELOAD.
   1. Mono sets the modem lines (DTR, RTS) with TIOCMGET, TIOCMSET, TIOCMBIS and TIOCMBIC, which
      a pseudo-terminal answers with ENOTTY, so Open fails. Where one of those four calls fails
      with ENOTTY, this reports success (TIOCMGET: no lines set).
   2. On such a port, Mono's ReadExisting waits for data when none is pending, where .NET
      Framework's returns an empty string at once. A poll without time limit for input on that
      port, with nothing pending, is answered at once, so the read that follows takes 0 bytes.
   Every other call goes through unchanged. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <poll.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <unistd.h>

static char faked[1024];

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real)(int, unsigned long, ...);
    va_list ap;
    void *arg;
    int result;

    va_start(ap, request);
    arg = va_arg(ap, void *);
    va_end(ap);
    if (!real)
        real = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    result = real(fd, request, arg);
    if (result == -1 && errno == ENOTTY &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET)
            *(int *)arg = 0;
        if (fd >= 0 && fd < (int)sizeof faked)
            faked[fd] = 1;
        return 0;
    }
    return result;
}

int poll(struct pollfd *fds, nfds_t count, int timeout)
{
    static int (*real)(struct pollfd *, nfds_t, int);
    int pending;

    if (!real)
        real = (int (*)(struct pollfd *, nfds_t, int))dlsym(RTLD_NEXT, "poll");
    if (count == 1 && timeout < 0 && (fds[0].events & POLLIN) && fds[0].fd >= 0 &&
        fds[0].fd < (int)sizeof faked && faked[fds[0].fd] && isatty(fds[0].fd) &&
        ioctl(fds[0].fd, FIONREAD, &pending) == 0 && pending == 0) {
        fds[0].revents = POLLIN;
        return 1;
    }
    return real(fds, count, timeout);
}
