/* Stands in for the modem lines of a real serial port on a pseudo-terminal.
 *
 * Mono's SerialPort (libMonoPosixHelper) sets DTR and RTS with TIOCMGET/TIOCMSET, which a
 * pty refuses with ENOTTY, so the port cannot be opened on the reader stand-in's pty.
 * Loaded with LD_PRELOAD, this ioctl calls the real one and, when a modem-line request fails
 * that way on a pty slave, answers it from a line state kept here instead.
 *
 * Build: gcc -shared -fPIC -o ptyshim.so ptyshim.c -ldl
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <stddef.h>
#include <sys/ioctl.h>
#include <sys/stat.h>
#include <sys/sysmacros.h>

/* DTR and RTS as set by the program; CTS, DSR and CD read as on, as with a reader attached. */
static int lines = TIOCM_DTR | TIOCM_RTS;

static int is_pty(int fd)
{
    struct stat st;
    /* Unix98 pty slaves (/dev/pts/N) have the major numbers 136 to 143. */
    return fstat(fd, &st) == 0 && S_ISCHR(st.st_mode) && major(st.st_rdev) >= 136 && major(st.st_rdev) <= 143;
}

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, void *);
    va_list ap;
    void *arg;
    int r, e, *bits;

    va_start(ap, request);
    arg = va_arg(ap, void *);
    va_end(ap);

    if (real_ioctl == NULL)
        real_ioctl = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");
    r = real_ioctl(fd, request, arg);
    e = errno;
    if (r != -1 || (e != ENOTTY && e != EINVAL) || !is_pty(fd)) {
        errno = e;
        return r;
    }

    bits = (int *)arg;
    switch (request) {
    case TIOCMGET:
        *bits = lines | TIOCM_CTS | TIOCM_DSR | TIOCM_CD;
        return 0;
    case TIOCMSET:
        lines = *bits;
        return 0;
    case TIOCMBIS:
        lines |= *bits;
        return 0;
    case TIOCMBIC:
        lines &= ~*bits;
        return 0;
    }
    errno = e;
    return r;
}
