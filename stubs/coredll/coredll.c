/*
 * Stand-in for the serial-port functions of Windows CE's coredll.dll, for Mono on Linux.
 *
 * 004's SerialPort.vb and Device.vb declare these functions with DllImport("coredll.dll");
 * Mono loads this libcoredll.so in its place. The functions do the real work over POSIX file
 * descriptors: a handle is the file descriptor itself.
 *
 * A port "COMn:" (or "COMn") is served by the path that the environment variable
 * FENBEREX_COMn names, e.g. FENBEREX_COM3=/tmp/gpsA for "COM3:". The path is usually a
 * pseudo-terminal (see stubs/gps-device.sh), but any file works. A port with no such setting
 * does not exist: CreateFileW returns INVALID_HANDLE_VALUE and GetLastError gives
 * ERROR_FILE_NOT_FOUND, as on Windows.
 *
 * Strings: the declarations give no CharSet, so Mono passes them as UTF-8 char*, including the
 * port name of CreateFileW.
 */
#define _GNU_SOURCE
#include <ctype.h>
#include <errno.h>
#include <fcntl.h>
#include <poll.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/eventfd.h>
#include <sys/file.h>
#include <sys/ioctl.h>
#include <sys/stat.h>
#include <termios.h>
#include <time.h>
#include <unistd.h>

#define EXPORT __attribute__((visibility("default")))

#define ERROR_SUCCESS 0
#define ERROR_FILE_NOT_FOUND 2
#define ERROR_ACCESS_DENIED 5
#define ERROR_INVALID_HANDLE 6
#define ERROR_GEN_FAILURE 31
#define ERROR_INVALID_PARAMETER 87
#define ERROR_INSUFFICIENT_BUFFER 122
#define INVALID_HANDLE_VALUE (-1)
#define WAIT_OBJECT_0 0
#define WAIT_TIMEOUT 258
#define WAIT_FAILED (-1)
#define MAXDWORD 0xFFFFFFFFu

/* Native layouts, matching the structures 004 passes ByRef. */
typedef struct {
    int32_t DCBlength;
    int32_t BaudRate;
    int32_t Flags;          /* fBinary .. fAbortOnError bit fields */
    int16_t wReserved;
    int16_t XonLim;
    int16_t XoffLim;
    uint8_t ByteSize;
    uint8_t Parity;         /* 0 none, 1 odd, 2 even, 3 mark, 4 space */
    uint8_t StopBits;       /* 0 one, 1 one and a half, 2 two */
    char XonChar, XoffChar, ErrorChar, EofChar, EvtChar;
    int16_t wReserved1;
} DCB;

typedef struct {
    uint32_t ReadIntervalTimeout;
    uint32_t ReadTotalTimeoutMultiplier;
    uint32_t ReadTotalTimeoutConstant;
    uint32_t WriteTotalTimeoutMultiplier;
    uint32_t WriteTotalTimeoutConstant;
} COMMTIMEOUTS;

typedef struct {
    int32_t Flags;
    int32_t cbInQue;
    int32_t cbOutQue;
} COMSTAT;

typedef struct {
    int32_t Internal;
    int32_t InternalHigh;
    int32_t Offset;
    int32_t OffsetHigh;
    int32_t hEvent;
} OVERLAPPED;

typedef struct {
    int32_t dwSize;
    int16_t wVersion;
    int16_t wReserved;
    DCB dcb;
    int32_t dwProviderSubType;
    int32_t dwProviderOffset;
    int32_t dwProviderSize;
    uint16_t wcProviderData[1];
} COMMCONFIG;

#define DCB_BINARY 0x1
#define DCB_OUTXCTSFLOW 0x4
#define DCB_OUTX 0x100
#define DCB_INX 0x200
#define EV_RXCHAR 0x1
#define PURGE_TXCLEAR 0x4
#define PURGE_RXCLEAR 0x8

/* What Windows keeps per open handle. */
#define MAX_HANDLES 4096
static struct handle {
    int open, is_tty, is_event;
    DCB dcb;
    COMMTIMEOUTS timeouts;
    int mask;
} handles[MAX_HANDLES];

static __thread int last_error;

static int fail(int code)
{
    last_error = code;
    errno = code; /* Mono's Marshal.GetLastWin32Error reads errno after SetLastError calls. */
    return 0;
}

static struct handle *get(int h)
{
    if (h < 0 || h >= MAX_HANDLES || !handles[h].open) return NULL;
    return &handles[h];
}

/* "COM3:" -> getenv("FENBEREX_COM3") */
static const char *port_path(const char *name)
{
    char var[64] = "FENBEREX_";
    size_t n = strlen(var);
    if (!name) return NULL;
    for (; *name && *name != ':' && n < sizeof var - 1; name++)
        var[n++] = (char)toupper((unsigned char)*name);
    var[n] = 0;
    const char *path = getenv(var);
    return (path && *path) ? path : NULL;
}

static const struct { int baud; speed_t speed; } speeds[] = {
    {110, B110}, {300, B300}, {600, B600}, {1200, B1200}, {2400, B2400}, {4800, B4800},
    {9600, B9600}, {19200, B19200}, {38400, B38400}, {57600, B57600}, {115200, B115200},
    {230400, B230400},
};

static long now_ms(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return ts.tv_sec * 1000L + ts.tv_nsec / 1000000L;
}

static void default_dcb(DCB *d)
{
    memset(d, 0, sizeof *d);
    d->DCBlength = sizeof(DCB);
    d->BaudRate = 9600;
    d->Flags = DCB_BINARY;
    d->ByteSize = 8;
    d->XonChar = 0x11;
    d->XoffChar = 0x13;
}

EXPORT int CreateFileW(const char *lpFileName, int dwDesiredAccess, int dwShareMode,
                       int lpSecurityAttributes, int dwCreationDisposition,
                       int dwFlagsAndAttributes, int hTemplateFile)
{
    (void)lpSecurityAttributes; (void)dwCreationDisposition; (void)dwFlagsAndAttributes;
    (void)hTemplateFile;
    const char *path = port_path(lpFileName);
    if (!path) { fail(ERROR_FILE_NOT_FOUND); return INVALID_HANDLE_VALUE; }
    int rd = (dwDesiredAccess & (int)0x80000000) != 0, wr = (dwDesiredAccess & 0x40000000) != 0;
    int fd = open(path, ((rd && wr) ? O_RDWR : wr ? O_WRONLY : O_RDONLY) | O_NOCTTY, 0);
    if (fd < 0) { fail(errno == ENOENT ? ERROR_FILE_NOT_FOUND : ERROR_ACCESS_DENIED); return INVALID_HANDLE_VALUE; }
    if (fd >= MAX_HANDLES) { close(fd); fail(ERROR_GEN_FAILURE); return INVALID_HANDLE_VALUE; }
    /* Share mode 0 asks for the port alone: a second open fails while the first holds it. */
    if (dwShareMode == 0 && flock(fd, LOCK_EX | LOCK_NB) != 0) {
        close(fd); fail(ERROR_ACCESS_DENIED); return INVALID_HANDLE_VALUE;
    }
    struct handle *p = &handles[fd];
    memset(p, 0, sizeof *p);
    p->open = 1;
    p->is_tty = isatty(fd);
    default_dcb(&p->dcb);
    if (p->is_tty) {
        struct termios t;
        if (tcgetattr(fd, &t) == 0) {
            cfmakeraw(&t);  /* A Windows serial port passes bytes through unchanged. */
            t.c_cflag |= CLOCAL | CREAD;
            t.c_cc[VMIN] = 0;
            t.c_cc[VTIME] = 0;
            tcsetattr(fd, TCSANOW, &t);
        }
    }
    last_error = ERROR_SUCCESS;
    return fd;
}

EXPORT int CloseHandle(int hObject)
{
    struct handle *p = get(hObject);
    if (!p) return fail(ERROR_INVALID_HANDLE);
    p->open = 0;
    close(hObject);
    return 1;
}

EXPORT int GetLastError(void)
{
    return last_error;
}

EXPORT int GetCommState(int hCommDev, DCB *lpDCB)
{
    struct handle *p = get(hCommDev);
    if (!p || p->is_event) return fail(ERROR_INVALID_HANDLE);
    if (!lpDCB) return fail(ERROR_INVALID_PARAMETER);
    DCB d = p->dcb;
    struct termios t;
    if (p->is_tty && tcgetattr(hCommDev, &t) == 0) {
        speed_t s = cfgetospeed(&t);
        for (size_t i = 0; i < sizeof speeds / sizeof *speeds; i++)
            if (speeds[i].speed == s) d.BaudRate = speeds[i].baud;
        switch (t.c_cflag & CSIZE) {
            case CS5: d.ByteSize = 5; break;
            case CS6: d.ByteSize = 6; break;
            case CS7: d.ByteSize = 7; break;
            default: d.ByteSize = 8; break;
        }
        if (!(t.c_cflag & PARENB)) d.Parity = 0;
        else if (t.c_cflag & CMSPAR) d.Parity = (t.c_cflag & PARODD) ? 3 : 4;
        else d.Parity = (t.c_cflag & PARODD) ? 1 : 2;
        if (!(t.c_cflag & CSTOPB)) d.StopBits = 0;
        else if (d.StopBits == 0) d.StopBits = 2;
    }
    d.DCBlength = sizeof(DCB);
    *lpDCB = d;
    return 1;
}

EXPORT int SetCommState(int hCommDev, DCB *lpDCB)
{
    struct handle *p = get(hCommDev);
    if (!p || p->is_event) return fail(ERROR_INVALID_HANDLE);
    if (!lpDCB || lpDCB->ByteSize < 5 || lpDCB->ByteSize > 8 || lpDCB->Parity > 4 || lpDCB->StopBits > 2)
        return fail(ERROR_INVALID_PARAMETER);
    speed_t speed = 0;
    for (size_t i = 0; i < sizeof speeds / sizeof *speeds; i++)
        if (speeds[i].baud == lpDCB->BaudRate) speed = speeds[i].speed;
    if (!speed) return fail(ERROR_INVALID_PARAMETER);
    if (p->is_tty) {
        struct termios t;
        if (tcgetattr(hCommDev, &t) != 0) return fail(ERROR_GEN_FAILURE);
        cfsetispeed(&t, speed);
        cfsetospeed(&t, speed);
        t.c_cflag &= ~(CSIZE | PARENB | PARODD | CMSPAR | CSTOPB | CRTSCTS);
        t.c_cflag |= lpDCB->ByteSize == 5 ? CS5 : lpDCB->ByteSize == 6 ? CS6 : lpDCB->ByteSize == 7 ? CS7 : CS8;
        switch (lpDCB->Parity) {
            case 1: t.c_cflag |= PARENB | PARODD; break;
            case 2: t.c_cflag |= PARENB; break;
            case 3: t.c_cflag |= PARENB | CMSPAR | PARODD; break;
            case 4: t.c_cflag |= PARENB | CMSPAR; break;
        }
        if (lpDCB->StopBits) t.c_cflag |= CSTOPB;
        if (lpDCB->Flags & DCB_OUTXCTSFLOW) t.c_cflag |= CRTSCTS;
        t.c_iflag &= ~(IXON | IXOFF);
        if (lpDCB->Flags & DCB_OUTX) t.c_iflag |= IXON;
        if (lpDCB->Flags & DCB_INX) t.c_iflag |= IXOFF;
        if (tcsetattr(hCommDev, TCSANOW, &t) != 0) return fail(ERROR_GEN_FAILURE);
    }
    p->dcb = *lpDCB;
    return 1;
}

EXPORT int SetupComm(int hFile, int dwInQueue, int dwOutQueue)
{
    struct handle *p = get(hFile);
    if (!p || p->is_event) return fail(ERROR_INVALID_HANDLE);
    if (dwInQueue < 0 || dwOutQueue < 0) return fail(ERROR_INVALID_PARAMETER);
    return 1; /* The kernel sizes its own tty queues. */
}

EXPORT int GetCommTimeouts(int hFile, COMMTIMEOUTS *lpCommTimeouts)
{
    struct handle *p = get(hFile);
    if (!p || p->is_event) return fail(ERROR_INVALID_HANDLE);
    *lpCommTimeouts = p->timeouts;
    return 1;
}

EXPORT int SetCommTimeouts(int hFile, COMMTIMEOUTS *lpCommTimeouts)
{
    struct handle *p = get(hFile);
    if (!p || p->is_event) return fail(ERROR_INVALID_HANDLE);
    p->timeouts = *lpCommTimeouts;
    return 1;
}

/* Bytes waiting to be read: the driver's count for a tty, pipe or socket, else the rest of a file. */
static int in_queue(int fd)
{
    int n = 0;
    struct stat st;
    if (fstat(fd, &st) == 0 && S_ISREG(st.st_mode)) {
        off_t pos = lseek(fd, 0, SEEK_CUR);
        return pos < 0 ? 0 : (int)(st.st_size - pos);
    }
    return ioctl(fd, FIONREAD, &n) == 0 ? n : 0;
}

EXPORT int ClearCommError(int hFile, int *lpErrors, COMSTAT *lpStat)
{
    struct handle *p = get(hFile);
    if (!p || p->is_event) return fail(ERROR_INVALID_HANDLE);
    if (lpErrors) *lpErrors = 0; /* Line errors are not reported by the POSIX tty layer. */
    if (lpStat) {
        int out = 0;
        lpStat->Flags = 0;
        lpStat->cbInQue = in_queue(hFile);
        lpStat->cbOutQue = (p->is_tty && ioctl(hFile, TIOCOUTQ, &out) == 0) ? out : 0;
    }
    return 1;
}

EXPORT int PurgeComm(int hFile, int dwFlags)
{
    struct handle *p = get(hFile);
    if (!p || p->is_event) return fail(ERROR_INVALID_HANDLE);
    if (p->is_tty) {
        /* Only bytes the port still holds are discarded. A pseudo-terminal holds none once
           written (TIOCOUTQ is 0), and tcflush would reach into the far end's input instead. */
        int pending = 0;
        int tx = (dwFlags & PURGE_TXCLEAR) && ioctl(hFile, TIOCOUTQ, &pending) == 0 && pending > 0;
        if ((dwFlags & PURGE_RXCLEAR) && tx) tcflush(hFile, TCIOFLUSH);
        else if (dwFlags & PURGE_RXCLEAR) tcflush(hFile, TCIFLUSH);
        else if (tx) tcflush(hFile, TCOFLUSH);
    }
    return 1;
}

/* Waits up to ms (negative: forever) for fd to become ready; 1 ready, 0 timed out. */
static int wait_fd(int fd, short events, long ms)
{
    struct pollfd pfd = { fd, events, 0 };
    int r;
    do r = poll(&pfd, 1, ms < 0 ? -1 : (int)ms); while (r < 0 && errno == EINTR);
    return r > 0;
}

/* Reads until the count is met or a COMMTIMEOUTS limit passes, as a Windows serial port does. */
EXPORT int ReadFile(int hFile, uint8_t *Buffer, int nNumberOfBytesToRead,
                    int *lpNumberOfBytesRead, OVERLAPPED *lpOverlapped)
{
    struct handle *p = get(hFile);
    if (lpNumberOfBytesRead) *lpNumberOfBytesRead = 0;
    if (!p || p->is_event) return fail(ERROR_INVALID_HANDLE);
    if (nNumberOfBytesToRead < 0 || (!Buffer && nNumberOfBytesToRead)) return fail(ERROR_INVALID_PARAMETER);
    COMMTIMEOUTS to = p->timeouts;
    int got = 0;
    int immediate = to.ReadIntervalTimeout == MAXDWORD && to.ReadTotalTimeoutMultiplier == 0 &&
                    to.ReadTotalTimeoutConstant == 0;
    long total = (long)to.ReadTotalTimeoutMultiplier * nNumberOfBytesToRead + to.ReadTotalTimeoutConstant;
    long deadline = (to.ReadTotalTimeoutMultiplier || to.ReadTotalTimeoutConstant) ? now_ms() + total : -1;
    while (got < nNumberOfBytesToRead) {
        long wait = deadline < 0 ? -1 : deadline - now_ms();
        if (immediate) wait = 0;
        else if (got > 0 && to.ReadIntervalTimeout && to.ReadIntervalTimeout != MAXDWORD &&
                 (wait < 0 || (long)to.ReadIntervalTimeout < wait))
            wait = to.ReadIntervalTimeout;
        if (deadline >= 0 && wait < 0) break;
        if (!wait_fd(hFile, POLLIN, wait)) break;
        ssize_t n = read(hFile, Buffer + got, (size_t)(nNumberOfBytesToRead - got));
        if (n < 0 && (errno == EINTR || errno == EAGAIN)) continue;
        if (n < 0) return fail(ERROR_GEN_FAILURE);
        if (n == 0) break; /* end of file */
        got += (int)n;
    }
    if (lpNumberOfBytesRead) *lpNumberOfBytesRead = got;
    if (lpOverlapped) { lpOverlapped->Internal = 0; lpOverlapped->InternalHigh = got; }
    return 1;
}

EXPORT int WriteFile(int hFile, const uint8_t *Buffer, int nNumberOfBytesToWrite,
                     int *lpNumberOfBytesWritten, OVERLAPPED *lpOverlapped)
{
    struct handle *p = get(hFile);
    if (lpNumberOfBytesWritten) *lpNumberOfBytesWritten = 0;
    if (!p || p->is_event) return fail(ERROR_INVALID_HANDLE);
    if (nNumberOfBytesToWrite < 0 || (!Buffer && nNumberOfBytesToWrite)) return fail(ERROR_INVALID_PARAMETER);
    COMMTIMEOUTS to = p->timeouts;
    long total = (long)to.WriteTotalTimeoutMultiplier * nNumberOfBytesToWrite + to.WriteTotalTimeoutConstant;
    long deadline = total ? now_ms() + total : -1;
    int sent = 0;
    while (sent < nNumberOfBytesToWrite) {
        long wait = deadline < 0 ? -1 : deadline - now_ms();
        if (deadline >= 0 && wait < 0) break;
        if (!wait_fd(hFile, POLLOUT, wait)) break;
        ssize_t n = write(hFile, Buffer + sent, (size_t)(nNumberOfBytesToWrite - sent));
        if (n < 0 && (errno == EINTR || errno == EAGAIN)) continue;
        if (n < 0) return fail(ERROR_GEN_FAILURE);
        sent += (int)n;
    }
    if (lpNumberOfBytesWritten) *lpNumberOfBytesWritten = sent;
    if (lpOverlapped) { lpOverlapped->Internal = 0; lpOverlapped->InternalHigh = sent; }
    return 1;
}

/* Every read and write completes before it returns, so the result is already in the OVERLAPPED. */
EXPORT int GetOverlappedResult(int hFile, OVERLAPPED *lpOverlapped,
                               int *lpNumberOfBytesTransferred, int bWait)
{
    (void)bWait;
    if (!get(hFile)) return fail(ERROR_INVALID_HANDLE);
    if (!lpOverlapped) return fail(ERROR_INVALID_PARAMETER);
    if (lpNumberOfBytesTransferred) *lpNumberOfBytesTransferred = lpOverlapped->InternalHigh;
    return 1;
}

EXPORT int SetCommMask(int hFile, int lpEvtMask)
{
    struct handle *p = get(hFile);
    if (!p || p->is_event) return fail(ERROR_INVALID_HANDLE);
    p->mask = lpEvtMask;
    return 1;
}

/* Blocks until a byte arrives when EV_RXCHAR is in the mask; other events are not raised. */
EXPORT int WaitCommEvent(int hFile, int *Mask, OVERLAPPED *lpOverlap)
{
    (void)lpOverlap;
    struct handle *p = get(hFile);
    if (!p || p->is_event) return fail(ERROR_INVALID_HANDLE);
    if (!(p->mask & EV_RXCHAR)) return fail(ERROR_INVALID_PARAMETER);
    while (in_queue(hFile) == 0 && !wait_fd(hFile, POLLIN, -1)) { }
    if (Mask) *Mask = EV_RXCHAR;
    return 1;
}

/* An event is an eventfd: signalled while its counter is non-zero. */
EXPORT int CreateEvent(int lpEventAttributes, int bManualReset, int bInitialState, const char *lpName)
{
    (void)lpEventAttributes; (void)lpName;
    int fd = eventfd(bInitialState ? 1 : 0, 0);
    if (fd < 0 || fd >= MAX_HANDLES) { if (fd >= 0) close(fd); fail(ERROR_GEN_FAILURE); return 0; }
    memset(&handles[fd], 0, sizeof handles[fd]);
    handles[fd].open = 1;
    handles[fd].is_event = bManualReset ? 2 : 1;
    return fd;
}

EXPORT int WaitForSingleObject(int hHandle, int dwMilliseconds)
{
    struct handle *p = get(hHandle);
    if (!p) { fail(ERROR_INVALID_HANDLE); return WAIT_FAILED; }
    if (!wait_fd(hHandle, POLLIN, dwMilliseconds)) return WAIT_TIMEOUT;
    if (p->is_event == 1) { uint64_t v; if (read(hHandle, &v, sizeof v) < 0) { } } /* auto-reset */
    return WAIT_OBJECT_0;
}

EXPORT int EscapeCommFunction(int hFile, int64_t ifunc)
{
    struct handle *p = get(hFile);
    if (!p || p->is_event) return fail(ERROR_INVALID_HANDLE);
    int bits = 0, r = 0;
    switch (ifunc) {
        case 3: bits = TIOCM_RTS; r = ioctl(hFile, TIOCMBIS, &bits); break; /* SETRTS */
        case 4: bits = TIOCM_RTS; r = ioctl(hFile, TIOCMBIC, &bits); break; /* CLRRTS */
        case 5: bits = TIOCM_DTR; r = ioctl(hFile, TIOCMBIS, &bits); break; /* SETDTR */
        case 6: bits = TIOCM_DTR; r = ioctl(hFile, TIOCMBIC, &bits); break; /* CLRDTR */
        case 7: break;                                                   /* RESETDEV */
        case 8: r = ioctl(hFile, TIOCSBRK); break;                       /* SETBREAK */
        case 9: r = ioctl(hFile, TIOCCBRK); break;                       /* CLRBREAK */
        default: return fail(ERROR_INVALID_PARAMETER);
    }
    /* A pseudo-terminal has no modem lines; the request is then accepted without effect. */
    if (r != 0 && errno != EINVAL && errno != ENOTTY) return fail(ERROR_GEN_FAILURE);
    return 1;
}

EXPORT int GetCommModemStatus(int hFile, int *lpModemStatus)
{
    struct handle *p = get(hFile);
    if (!p || p->is_event) return fail(ERROR_INVALID_HANDLE);
    int bits = 0, status = 0;
    if (ioctl(hFile, TIOCMGET, &bits) == 0) {
        if (bits & TIOCM_CTS) status |= 0x10;
        if (bits & TIOCM_DSR) status |= 0x20;
        if (bits & TIOCM_RI) status |= 0x40;
        if (bits & TIOCM_CD) status |= 0x80;
    }
    if (lpModemStatus) *lpModemStatus = status;
    return 1;
}

static const struct { int code; const char *text; } messages[] = {
    {0, "The operation completed successfully."},
    {2, "The system cannot find the file specified."},
    {5, "Access is denied."},
    {6, "The handle is invalid."},
    {31, "A device attached to the system is not functioning."},
    {87, "The parameter is incorrect."},
    {122, "The data area passed to a system call is too small."},
};

/* FORMAT_MESSAGE_FROM_SYSTEM into a caller's buffer of nSize characters. */
EXPORT int FormatMessage(int dwFlags, int lpSource, int dwMessageId, int dwLanguageId,
                         char *lpBuffer, int nSize, int Arguments)
{
    (void)lpSource; (void)dwLanguageId; (void)Arguments;
    if (!(dwFlags & 0x1000) || (dwFlags & 0x100) || !lpBuffer || nSize <= 0) return fail(ERROR_INVALID_PARAMETER);
    for (size_t i = 0; i < sizeof messages / sizeof *messages; i++) {
        if (messages[i].code != dwMessageId) continue;
        int len = snprintf(lpBuffer, (size_t)nSize, "%s\r\n", messages[i].text);
        if (len >= nSize) return fail(ERROR_INSUFFICIENT_BUFFER);
        return len;
    }
    return fail(317); /* ERROR_MR_MID_NOT_FOUND */
}

/* A port exists when its setting names a path that exists. */
EXPORT int GetDefaultCommConfigA(const char *lpszName, COMMCONFIG *lpCC, int *lpdwSize)
{
    const char *path = port_path(lpszName);
    struct stat st;
    if (!path || stat(path, &st) != 0) return fail(ERROR_FILE_NOT_FOUND);
    if (!lpdwSize || *lpdwSize < (int)sizeof(COMMCONFIG)) {
        if (lpdwSize) *lpdwSize = sizeof(COMMCONFIG);
        return fail(ERROR_INSUFFICIENT_BUFFER);
    }
    memset(lpCC, 0, sizeof *lpCC);
    lpCC->dwSize = sizeof(COMMCONFIG);
    lpCC->wVersion = 1;
    default_dcb(&lpCC->dcb);
    lpCC->dwProviderSubType = 1; /* PST_RS232 */
    *lpdwSize = sizeof(COMMCONFIG);
    return 1;
}
