/* Stand-in for the modem-control lines (DTR, RTS, ...) of a serial port when the port is one end of a pseudo-terminal
   pair (socat pty,raw,echo=0 pty,raw,echo=0): a pty has no such lines, Linux answers TIOCMGET/TIOCMSET on it with
   ENOTTY, and Mono's SerialPort.Open with DtrEnable/RtsEnable (158) then fails with "Inappropriate ioctl for device".
   Preloaded into mono (LD_PRELOAD=.../ptyserial.so), this keeps the lines set on such a device in memory instead.
   AppServer.csproj builds it beside AppServer.exe (gcc -shared -fPIC -o ptyserial.so ptyserial.c -ldl). */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

static int lines;

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real)(int, unsigned long, ...);
    va_list ap;
    va_start(ap, request);
    void *arg = va_arg(ap, void *);
    va_end(ap);
    if (!real) real = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    int rc = real(fd, request, arg);
    if (rc == -1 && errno == ENOTTY && (request == TIOCMGET || request == TIOCMSET))
    {
        if (request == TIOCMGET) *(int *)arg = lines; else lines = *(int *)arg;
        return 0;
    }
    return rc;
}
