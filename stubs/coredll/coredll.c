/*
 * Stand-in for the serial port part of the Windows CE system library coredll.dll, for Linux.
 * ParSerial calls these functions through DllImport("coredll.dll"), and Mono loads this file,
 * built as libcoredll.so, in its place. Only the functions that ParSerial calls are here.
 *
 * CreateFile opens "COMn:" (or "\\.\COMn:") as the terminal device that the environment
 * variable COMn names, for example a pseudo-terminal made by socat. The line settings of the
 * DCB go to the device through termios. A pseudo-terminal has no modem lines, so RTS and DTR
 * are kept here and wired back as a loopback plug does: CTS follows RTS and DSR follows DTR.
 * COREDLL_CTS_DELAY, if set, is the number of milliseconds CTS lags behind RTS.
 */
#include <asm/ioctls.h>
#include <asm/termbits.h>
#include <errno.h>
#include <poll.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <fcntl.h>
#include <time.h>
#include <unistd.h>

int ioctl(int fd, unsigned long request, ...);

typedef struct {
    int DCBlength, BaudRate, Bits1;
    short wReserved, XonLim, XoffLim;
    unsigned char ByteSize, Parity, StopBits, XonChar, XoffChar, ErrorChar, EofChar, EvtChar;
    short wReserved2;
} DCB;

typedef struct {
    int ReadIntervalTimeout, ReadTotalTimeoutMultiplier, ReadTotalTimeoutConstant;
    int WriteTotalTimeoutMultiplier, WriteTotalTimeoutConstant;
} COMMTIMEOUTS;

typedef struct { int Bits1, cbInQue, cbOutQue; } COMSTAT;

#define MAX_HANDLES 1024
#define PURGE_TXCLEAR 0x4
#define PURGE_RXCLEAR 0x8
#define MS_CTS_ON 0x10
#define MS_DSR_ON 0x20

/* What a port keeps that the device cannot: the DCB's flag word, the timeouts and the lines. */
static struct {
    int bits1, rts, dtr;
    COMMTIMEOUTS timeouts;
    struct timespec rtsOn;
} ports[MAX_HANDLES];

static const int rates[][2] = {
    {110, B110}, {300, B300}, {600, B600}, {1200, B1200}, {2400, B2400}, {4800, B4800},
    {9600, B9600}, {19200, B19200}, {38400, B38400}, {57600, B57600}, {115200, B115200}};

static int valid(int h) { return h >= 0 && h < MAX_HANDLES; }

static long long msecNow(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec * 1000LL + t.tv_nsec / 1000000;
}

int CreateFile(const char *name, int access, int share, int security, int disposition,
               int flags, int templ)
{
    const char *com = name ? strstr(name, "COM") : NULL;
    char var[32];
    const char *path;
    int fd;
    if (com == NULL) return -1;
    snprintf(var, sizeof var, "COM%d", atoi(com + 3));
    path = getenv(var);
    if (path == NULL) return -1;
    fd = open(path, O_RDWR | O_NOCTTY);
    if (fd >= 0 && !valid(fd)) { close(fd); return -1; }
    if (fd >= 0) memset(&ports[fd], 0, sizeof ports[fd]);
    return fd;
}

int CloseHandle(int h) { return close(h) == 0; }

int SetupComm(int h, int inQueue, int outQueue) { return valid(h); }

int GetCommState(int h, DCB *dcb)
{
    struct termios2 t;
    if (!valid(h) || ioctl(h, TCGETS2, &t) != 0) return 0;
    dcb->DCBlength = sizeof(DCB);
    dcb->BaudRate = t.c_ospeed;
    dcb->Bits1 = ports[h].bits1;
    dcb->ByteSize = (t.c_cflag & CSIZE) == CS5 ? 5 : (t.c_cflag & CSIZE) == CS6 ? 6
                  : (t.c_cflag & CSIZE) == CS7 ? 7 : 8;
    if (!(t.c_cflag & PARENB)) dcb->Parity = 0;
    else if (t.c_cflag & CMSPAR) dcb->Parity = (t.c_cflag & PARODD) ? 3 : 4;
    else dcb->Parity = (t.c_cflag & PARODD) ? 1 : 2;
    dcb->StopBits = (t.c_cflag & CSTOPB) ? 2 : 0;
    return 1;
}

int SetCommState(int h, DCB *dcb)
{
    static const int sizes[] = {CS5, CS6, CS7, CS8};
    struct termios2 t;
    int mode;
    size_t i;
    if (!valid(h) || dcb->ByteSize < 5 || dcb->ByteSize > 8 || dcb->Parity > 4) return 0;
    if (ioctl(h, TCGETS2, &t) != 0) return 0;
    /* raw bytes in and out */
    t.c_iflag &= ~(IGNBRK | BRKINT | PARMRK | ISTRIP | INLCR | IGNCR | ICRNL | IXON | IXOFF | INPCK);
    t.c_oflag &= ~OPOST;
    t.c_lflag &= ~(ECHO | ECHONL | ICANON | ISIG | IEXTEN);
    t.c_cflag &= ~(CBAUD | CIBAUD | CSIZE | PARENB | PARODD | CMSPAR | CSTOPB);
    t.c_cflag |= CREAD | CLOCAL | sizes[dcb->ByteSize - 5];
    t.c_cc[VMIN] = 1;
    t.c_cc[VTIME] = 0;
    mode = BOTHER;
    for (i = 0; i < sizeof rates / sizeof rates[0]; i++)
        if (rates[i][0] == dcb->BaudRate) mode = rates[i][1];
    t.c_cflag |= mode;
    t.c_ispeed = t.c_ospeed = dcb->BaudRate;
    if (dcb->Parity != 0) t.c_cflag |= PARENB;
    if (dcb->Parity == 1 || dcb->Parity == 3) t.c_cflag |= PARODD;
    if (dcb->Parity >= 3) t.c_cflag |= CMSPAR;
    if (dcb->StopBits != 0) t.c_cflag |= CSTOPB;
    if (dcb->Bits1 & 0x2) t.c_iflag |= INPCK;
    if (ioctl(h, TCSETS2, &t) != 0) return 0;
    ports[h].bits1 = dcb->Bits1;
    /* fDtrControl (bits 4-5) and fRtsControl (bits 12-13): enable and handshake raise the line */
    mode = (dcb->Bits1 >> 4) & 3;
    ports[h].dtr = mode == 1 || mode == 2;
    mode = (dcb->Bits1 >> 12) & 3;
    if ((mode == 1 || mode == 2) && !ports[h].rts) clock_gettime(CLOCK_MONOTONIC, &ports[h].rtsOn);
    ports[h].rts = mode == 1 || mode == 2;
    return 1;
}

int SetCommTimeouts(int h, COMMTIMEOUTS *timeouts)
{
    if (!valid(h)) return 0;
    ports[h].timeouts = *timeouts;
    return 1;
}

int PurgeComm(int h, int flags)
{
    if ((flags & PURGE_RXCLEAR) && ioctl(h, TCFLSH, TCIFLUSH) != 0) return 0;
    if ((flags & PURGE_TXCLEAR) && ioctl(h, TCFLSH, TCOFLUSH) != 0) return 0;
    return 1;
}

int ClearCommError(int h, int *errors, COMSTAT *stat)
{
    int in = 0, out = 0;
    if (ioctl(h, TIOCINQ, &in) != 0 || ioctl(h, TIOCOUTQ, &out) != 0) return 0;
    if (errors) *errors = 0;
    if (stat) { stat->Bits1 = 0; stat->cbInQue = in; stat->cbOutQue = out; }
    return 1;
}

/* Returns when n bytes are in or the read total timeout has run out; 0 means no timeout. */
int ReadFile(int h, unsigned char *buf, int n, int *nRead, void *overlapped)
{
    COMMTIMEOUTS *to;
    long long total, deadline;
    int got = 0, r, wait;
    struct pollfd p;
    if (!valid(h)) return 0;
    to = &ports[h].timeouts;
    total = (long long)to->ReadTotalTimeoutMultiplier * n + to->ReadTotalTimeoutConstant;
    deadline = msecNow() + total;
    while (got < n) {
        wait = total == 0 ? -1 : (int)(deadline - msecNow());
        if (total != 0 && wait <= 0) break;
        p.fd = h;
        p.events = POLLIN;
        r = poll(&p, 1, wait);
        if (r < 0 && errno == EINTR) continue;
        if (r < 0 || (p.revents & (POLLERR | POLLNVAL))) return 0;
        if (r == 0) break;
        r = read(h, buf + got, n - got);
        if (r < 0 && (errno == EINTR || errno == EAGAIN)) continue;
        if (r <= 0) return 0;
        got += r;
    }
    if (nRead) *nRead = got;
    return 1;
}

int WriteFile(int h, const unsigned char *buf, int n, int *nWritten, void *overlapped)
{
    int done = 0, r;
    while (done < n) {
        r = write(h, buf + done, n - done);
        if (r < 0 && errno == EINTR) continue;
        if (r < 0) return 0;
        done += r;
    }
    if (nWritten) *nWritten = done;
    return 1;
}

int EscapeCommFunction(int h, int func)
{
    if (!valid(h)) return 0;
    switch (func) {
    case 3: /* SETRTS */
        if (!ports[h].rts) clock_gettime(CLOCK_MONOTONIC, &ports[h].rtsOn);
        ports[h].rts = 1;
        return 1;
    case 4: ports[h].rts = 0; return 1; /* CLRRTS */
    case 5: ports[h].dtr = 1; return 1; /* SETDTR */
    case 6: ports[h].dtr = 0; return 1; /* CLRDTR */
    }
    return 0;
}

int GetCommModemStatus(int h, int *status)
{
    const char *lag = getenv("COREDLL_CTS_DELAY");
    long long since;
    if (!valid(h)) return 0;
    since = msecNow() - (ports[h].rtsOn.tv_sec * 1000LL + ports[h].rtsOn.tv_nsec / 1000000);
    *status = 0;
    if (ports[h].rts && since >= (lag ? atoi(lag) : 0)) *status |= MS_CTS_ON;
    if (ports[h].dtr) *status |= MS_DSR_ON;
    return 1;
}
