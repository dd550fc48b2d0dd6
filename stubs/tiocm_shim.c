/* Stand-in for the adapter's serial line on a pty, loaded with LD_PRELOAD into the program.
 * 1. A pty has no modem lines, so Mono's SerialPort.Open fails on TIOCMGET/TIOCMSET/TIOCMBIS/
 *    TIOCMBIC with ENOTTY ("Inappropriate ioctl for device"). Those four calls succeed on a
 *    terminal here; TIOCMGET reports no lines set.
 * 2. ReadExisting returns "" at once when nothing is waiting, as the adapter's driver does on
 *    Windows: Mono's takes BytesToRead (FIONREAD) and then polls the line even for 0 bytes, which
 *    waits until data comes. After FIONREAD finds a terminal's input empty, the next poll of it
 *    answers at once, and the read of 0 bytes that follows returns 0.
 * Every other call goes to the C library unchanged. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <poll.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <unistd.h>

static unsigned char found_empty[1024];

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list args;
    va_start(args, request);
    void *arg = va_arg(args, void *);
    va_end(args);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    int result = real_ioctl(fd, request, arg);
    if (request == FIONREAD && result == 0 && fd >= 0 && fd < 1024 && isatty(fd))
        found_empty[fd] = *(int *)arg == 0;
    if (result == -1 && errno == ENOTTY && isatty(fd) &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET)
            *(int *)arg = 0;
        return 0;
    }
    return result;
}

int poll(struct pollfd *fds, nfds_t count, int timeout)
{
    static int (*real_poll)(struct pollfd *, nfds_t, int);
    if (!real_poll)
        real_poll = (int (*)(struct pollfd *, nfds_t, int))dlsym(RTLD_NEXT, "poll");
    if (count == 1 && fds[0].fd >= 0 && fds[0].fd < 1024 && found_empty[fds[0].fd]) {
        found_empty[fds[0].fd] = 0;
        fds[0].revents = fds[0].events & POLLIN;
        return 1;
    }
    return real_poll(fds, count, timeout);
}
