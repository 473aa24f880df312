/* Stand-in for a real serial port's modem-control lines, which a pty lacks: LD_PRELOAD library for
   running Mono's System.IO.Ports.SerialPort on a socat pty pair. Mono sets and reads DTR/RTS with
   TIOCMBIS/TIOCMBIC/TIOCMGET/TIOCMSET, which fail on a pty; on pty fds these succeed here against a
   per-process line state (CTS/DSR/CD always up). Every other call goes to the real ioctl.
   Build: gcc -shared -fPIC -o ptyioctl.so stubs/ptyioctl.c -ldl
   Use:   LD_PRELOAD=/path/ptyioctl.so mono prog.exe */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <sys/stat.h>
#include <sys/sysmacros.h>

static int lines = TIOCM_DTR | TIOCM_RTS;

static int is_pty(int fd)
{
    struct stat st;
    if (fstat(fd, &st) != 0 || !S_ISCHR(st.st_mode)) return 0;
    unsigned int m = major(st.st_rdev);
    return (m >= 136 && m <= 143) || (m == 5 && minor(st.st_rdev) == 2);
}

int ioctl(int fd, unsigned long req, ...)
{
    static int (*real)(int, unsigned long, ...);
    va_list ap;
    va_start(ap, req);
    void *arg = va_arg(ap, void *);
    va_end(ap);
    if (!real) real = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    if ((req == TIOCMBIS || req == TIOCMBIC || req == TIOCMGET || req == TIOCMSET) && is_pty(fd)) {
        int *v = (int *)arg;
        if (req == TIOCMGET) *v = lines | TIOCM_CTS | TIOCM_DSR | TIOCM_CD;
        else if (req == TIOCMSET) lines = *v;
        else if (req == TIOCMBIS) lines |= *v;
        else lines &= ~*v;
        return 0;
    }
    return real(fd, req, arg);
}
