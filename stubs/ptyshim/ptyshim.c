/*
 * LD_PRELOAD shim so that Mono's SerialPort can open a pseudo-terminal (a socat pty standing in
 * for a COM port). The kernel answers ENOTTY to the modem-line ioctls on a pty; Mono 6.8 only
 * tolerates EINVAL there and fails with "Inappropriate ioctl for device". Here TIOCMGET, TIOCMSET,
 * TIOCMBIS and TIOCMBIC succeed on a terminal that refuses them: the modem-line bits are kept per
 * descriptor, so TIOCMGET reads back what was set. Every other call goes to the real ioctl.
 * poll on one terminal keeps its deadline across EINTR: Mono restarts poll with the full timeout after
 * each signal, and the GC's signals would otherwise keep a read of a silent port waiting for ever.
 *
 * Build: gcc -shared -fPIC -O2 -o libptyshim.so ptyshim.c -ldl
 * Use:   LD_PRELOAD=/path/to/libptyshim.so mono Program.exe
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <poll.h>
#include <time.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <unistd.h>

#define MAXFD 1024
static int modem_bits[MAXFD];

typedef int (*ioctl_fn)(int, unsigned long, ...);

int ioctl(int fd, unsigned long request, ...)
{
    static ioctl_fn real_ioctl;
    va_list ap;
    void *arg;
    int rc, *bits;

    va_start(ap, request);
    arg = va_arg(ap, void *);
    va_end(ap);
    if (real_ioctl == NULL)
        real_ioctl = (ioctl_fn)dlsym(RTLD_NEXT, "ioctl");
    rc = real_ioctl(fd, request, arg);
    if (rc != -1 || errno != ENOTTY || fd < 0 || fd >= MAXFD || arg == NULL)
        return rc;
    if (request != TIOCMGET && request != TIOCMSET && request != TIOCMBIS && request != TIOCMBIC)
        return rc;
    if (!isatty(fd)) {
        errno = ENOTTY;
        return rc;
    }
    bits = (int *)arg;
    switch (request) {
    case TIOCMGET: *bits = modem_bits[fd]; break;
    case TIOCMSET: modem_bits[fd] = *bits; break;
    case TIOCMBIS: modem_bits[fd] |= *bits; break;
    case TIOCMBIC: modem_bits[fd] &= ~*bits; break;
    }
    return 0;
}

static long now_ms(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec * 1000L + t.tv_nsec / 1000000;
}

int poll(struct pollfd *fds, nfds_t n, int timeout)
{
    static int (*real_poll)(struct pollfd *, nfds_t, int);
    long end;
    int rc;

    if (real_poll == NULL)
        real_poll = (int (*)(struct pollfd *, nfds_t, int))dlsym(RTLD_NEXT, "poll");
    if (timeout <= 0 || n != 1 || !isatty(fds[0].fd))
        return real_poll(fds, n, timeout);
    end = now_ms() + timeout;
    while ((rc = real_poll(fds, n, timeout)) == -1 && errno == EINTR) {
        timeout = (int)(end - now_ms());
        if (timeout <= 0) {
            fds[0].revents = 0;
            return 0;
        }
    }
    return rc;
}
