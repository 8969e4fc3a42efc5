/* Stand-in for the modem lines of a real serial port (RS-232 DTR/RTS/CTS/...), which a
 * pseudo-terminal does not have. Part of the plumbing for the stand-in banknote reader
 * (a device, not rebuilt): see ../../shared/DEVICE.md.
 *
 * Mono's SerialPort sets DTR and RTS on Open and on RtsEnable; on a pty those ioctls fail with
 * ENOTTY and Open throws. Loaded with LD_PRELOAD, this library wraps ioctl(): the real call is
 * always made first, and only when it failed with ENOTTY for TIOCMGET/TIOCMSET/TIOCMBIS/TIOCMBIC
 * are the line bits kept in a variable and 0 returned. Every other call is left untouched.
 *
 * Build: gcc -shared -fPIC -o libptyshim.so ptyshim.c -ldl
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <stddef.h>
#include <sys/ioctl.h>

typedef int (*ioctl_reale_t)(int, unsigned long, ...);

/* The input lines read as asserted (a device is there); DTR/RTS follow what the program sets. */
static int linee = TIOCM_CTS | TIOCM_DSR | TIOCM_CAR;

int ioctl(int fd, unsigned long richiesta, ...)
{
    static ioctl_reale_t ioctl_reale;
    va_list ap;
    void *arg;
    int r;

    va_start(ap, richiesta);
    arg = va_arg(ap, void *);
    va_end(ap);

    if (!ioctl_reale)
        ioctl_reale = (ioctl_reale_t)dlsym(RTLD_NEXT, "ioctl");
    r = ioctl_reale(fd, richiesta, arg);
    if (r != -1 || errno != ENOTTY || arg == NULL)
        return r;

    switch (richiesta) {
    case TIOCMGET: *(int *)arg = linee; break;
    case TIOCMSET: linee = *(int *)arg; break;
    case TIOCMBIS: linee |= *(int *)arg; break;
    case TIOCMBIC: linee &= ~*(int *)arg; break;
    default: return r; /* errno is still ENOTTY */
    }
    errno = 0;
    return 0;
}
