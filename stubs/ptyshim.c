/* Stand-in for a serial adapter's modem lines, which a pseudo-terminal lacks. Loaded with
   LD_PRELOAD into mono, it makes TIOCMGET and TIOCMSET succeed on a pty (they keep the lines
   set last) and lets tcsetattr succeed there with the parity bits cleared.
   Build: gcc -shared -fPIC -o stubs/ptyshim.so stubs/ptyshim.c -ldl */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdarg.h>
#include <string.h>
#include <sys/ioctl.h>
#include <termios.h>
#include <unistd.h>

static int modem_lines;

static int on_pty(int fd)
{
    char name[64];
    return ttyname_r(fd, name, sizeof name) == 0 && strncmp(name, "/dev/pts/", 9) == 0;
}

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list args;
    va_start(args, request);
    void *arg = va_arg(args, void *);
    va_end(args);
    if (!real_ioctl)
        real_ioctl = dlsym(RTLD_NEXT, "ioctl");
    if ((request == TIOCMGET || request == TIOCMSET) && on_pty(fd)) {
        if (request == TIOCMGET)
            *(int *)arg = modem_lines;
        else
            modem_lines = *(int *)arg;
        return 0;
    }
    return real_ioctl(fd, request, arg);
}

int tcsetattr(int fd, int action, const struct termios *settings)
{
    static int (*real_tcsetattr)(int, int, const struct termios *);
    if (!real_tcsetattr)
        real_tcsetattr = dlsym(RTLD_NEXT, "tcsetattr");
    if (on_pty(fd)) {
        struct termios without_parity = *settings;
        without_parity.c_cflag &= ~(PARENB | PARODD);
        return real_tcsetattr(fd, action, &without_parity);
    }
    return real_tcsetattr(fd, action, settings);
}
