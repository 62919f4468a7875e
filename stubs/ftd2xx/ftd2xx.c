/*
 * Stand-in for the FTDI D2XX driver (FTD2XX.dll) and the USB serial chip behind it.
 *
 * Devices come from the file named by FTD2XX_CONFIG, one line a device, fields separated by ';':
 *   serial;description;location id;VID/PID (0x04036001);EEPROM user-area file;host:port
 * Bytes written to an open device go to the TCP address of the device behind the chip; bytes that
 * come back are counted by FT_GetQueueStatus and returned by FT_Read. The user area is the file
 * (made with 64 zero bytes when missing). CTS and DSR follow RTS and DTR (a looped-back cable).
 *
 * The same library gives Windows' LoadLibrary/GetProcAddress (the driver's own functions, found by
 * name) and lets a pseudo-terminal stand for a COM port: the modem-line ioctls that a pty refuses
 * succeed. Load it with LD_PRELOAD.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <fcntl.h>
#include <netdb.h>
#include <poll.h>
#include <pthread.h>
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/ioctl.h>
#include <sys/socket.h>
#include <termios.h>
#include <unistd.h>

typedef uint32_t DWORD;
typedef void *FT_HANDLE;

enum { FT_OK, FT_INVALID_HANDLE, FT_DEVICE_NOT_FOUND, FT_DEVICE_NOT_OPENED, FT_IO_ERROR,
       FT_INSUFFICIENT_RESOURCES, FT_INVALID_PARAMETER, FT_INVALID_BAUD_RATE, FT_EEPROM_READ_FAILED = 11,
       FT_EEPROM_WRITE_FAILED, FT_INVALID_ARGS = 16, FT_NOT_SUPPORTED, FT_OTHER_ERROR };

#define MAX_DEVICES 16
#define RX_SIZE 65536
#define UA_SIZE 64

typedef struct {
    char serial[16], description[64], uafile[256], host[128], port[16];
    DWORD location, id;
} config_t;

typedef struct {
    int open, sock;
    config_t cfg;
    pthread_mutex_t lock;
    unsigned char rx[RX_SIZE];
    DWORD rxlen, baud, read_timeout, write_timeout, deadman, retries, usbsize, events;
    unsigned char bits, stop, parity, latency, bitmode, dtr, rts, xon, xoff;
    unsigned short flow;
} device_t;

static device_t devices[MAX_DEVICES];
static pthread_mutex_t table_lock = PTHREAD_MUTEX_INITIALIZER;

static int read_config(config_t *list)
{
    const char *path = getenv("FTD2XX_CONFIG");
    FILE *f = path ? fopen(path, "r") : NULL;
    char line[1024];
    int n = 0;
    if (!f) return 0;
    while (n < MAX_DEVICES && fgets(line, sizeof line, f)) {
        char *field[6] = {0}, *save = NULL, *p;
        int k = 0;
        line[strcspn(line, "\r\n")] = 0;
        if (!line[0] || line[0] == '#') continue;
        for (p = strtok_r(line, ";", &save); p && k < 6; p = strtok_r(NULL, ";", &save)) field[k++] = p;
        if (k < 4) continue;
        memset(&list[n], 0, sizeof list[n]);
        snprintf(list[n].serial, sizeof list[n].serial, "%s", field[0]);
        snprintf(list[n].description, sizeof list[n].description, "%s", field[1]);
        list[n].location = (DWORD)strtoul(field[2], NULL, 0);
        list[n].id = (DWORD)strtoul(field[3], NULL, 0);
        if (field[4]) snprintf(list[n].uafile, sizeof list[n].uafile, "%s", field[4]);
        if (field[5] && (p = strrchr(field[5], ':'))) {
            *p = 0;
            snprintf(list[n].host, sizeof list[n].host, "%s", field[5]);
            snprintf(list[n].port, sizeof list[n].port, "%s", p + 1);
        }
        n++;
    }
    fclose(f);
    return n;
}

static device_t *dev(FT_HANDLE h)
{
    device_t *d = (device_t *)h;
    if (d < devices || d >= devices + MAX_DEVICES || !d->open) return NULL;
    return d;
}

static int connect_peer(const config_t *c)
{
    struct addrinfo hints = {0}, *ai;
    int s;
    if (!c->host[0]) return -1;
    hints.ai_socktype = SOCK_STREAM;
    if (getaddrinfo(c->host, c->port, &hints, &ai)) return -1;
    s = socket(ai->ai_family, SOCK_STREAM, 0);
    if (s >= 0 && connect(s, ai->ai_addr, ai->ai_addrlen)) { close(s); s = -1; }
    freeaddrinfo(ai);
    return s;
}

/* Moves what the peer has sent into the receive queue, waiting up to wait_ms for it. */
static void pull(device_t *d, int wait_ms)
{
    struct pollfd p = { d->sock, POLLIN, 0 };
    while (d->sock >= 0 && d->rxlen < RX_SIZE && poll(&p, 1, wait_ms) > 0) {
        ssize_t n = recv(d->sock, d->rx + d->rxlen, RX_SIZE - d->rxlen, 0);
        if (n <= 0) { close(d->sock); d->sock = -1; break; }
        d->rxlen += (DWORD)n;
        wait_ms = 0;
    }
}

DWORD FT_CreateDeviceInfoList(DWORD *count)
{
    config_t list[MAX_DEVICES];
    *count = (DWORD)read_config(list);
    return FT_OK;
}

DWORD FT_GetDeviceInfoDetail(DWORD index, DWORD *flags, DWORD *type, DWORD *id, DWORD *locid,
                             char *serial, char *description, FT_HANDLE *handle)
{
    config_t list[MAX_DEVICES];
    int i, n = read_config(list);
    if (index >= (DWORD)n) return FT_DEVICE_NOT_FOUND;
    *flags = 0; *handle = NULL;
    for (i = 0; i < MAX_DEVICES; i++)
        if (devices[i].open && !strcmp(devices[i].cfg.serial, list[index].serial)) {
            *flags = 1; *handle = &devices[i];
        }
    *type = 5; /* FT232R */
    *id = list[index].id;
    *locid = list[index].location;
    strcpy(serial, list[index].serial);
    strcpy(description, list[index].description);
    return FT_OK;
}

DWORD FT_OpenEx(void *arg, DWORD flags, FT_HANDLE *handle)
{
    config_t list[MAX_DEVICES];
    int i, n = read_config(list), found = -1;
    *handle = NULL;
    for (i = 0; i < n && found < 0; i++)
        if ((flags == 1 && !strcmp((const char *)arg, list[i].serial)) ||
            (flags == 2 && !strcmp((const char *)arg, list[i].description)) ||
            (flags == 4 && (DWORD)(uintptr_t)arg == list[i].location)) found = i;
    if (found < 0) return FT_DEVICE_NOT_FOUND;
    pthread_mutex_lock(&table_lock);
    for (i = 0; i < MAX_DEVICES; i++)
        if (devices[i].open && !strcmp(devices[i].cfg.serial, list[found].serial)) {
            pthread_mutex_unlock(&table_lock);
            return FT_DEVICE_NOT_OPENED; /* already open */
        }
    for (i = 0; i < MAX_DEVICES && devices[i].open; i++) ;
    if (i == MAX_DEVICES) { pthread_mutex_unlock(&table_lock); return FT_INSUFFICIENT_RESOURCES; }
    memset(&devices[i], 0, sizeof devices[i]);
    pthread_mutex_init(&devices[i].lock, NULL);
    devices[i].cfg = list[found];
    devices[i].sock = connect_peer(&list[found]);
    devices[i].baud = 9600; devices[i].bits = 8; devices[i].latency = 16; devices[i].usbsize = 4096;
    devices[i].open = 1;
    *handle = &devices[i];
    pthread_mutex_unlock(&table_lock);
    return FT_OK;
}

DWORD FT_Close(FT_HANDLE h)
{
    device_t *d = dev(h);
    if (!d) return FT_INVALID_HANDLE;
    pthread_mutex_lock(&d->lock);
    if (d->sock >= 0) close(d->sock);
    d->open = 0;
    pthread_mutex_unlock(&d->lock);
    return FT_OK;
}

/* The setting calls: each stores its value on the open device. */
#define SETTER(name, params, body) \
    DWORD name params { device_t *d = dev(h); if (!d) return FT_INVALID_HANDLE; body; return FT_OK; }

SETTER(FT_SetBaudRate, (FT_HANDLE h, DWORD baud), if (!baud) return FT_INVALID_BAUD_RATE; d->baud = baud)
SETTER(FT_SetDataCharacteristics, (FT_HANDLE h, unsigned char bits, unsigned char stop, unsigned char parity),
       if ((bits != 7 && bits != 8) || (stop != 0 && stop != 2) || parity > 4) return FT_INVALID_PARAMETER;
       d->bits = bits; d->stop = stop; d->parity = parity)
SETTER(FT_SetFlowControl, (FT_HANDLE h, unsigned short flow, unsigned char xon, unsigned char xoff),
       d->flow = flow; d->xon = xon; d->xoff = xoff)
SETTER(FT_SetTimeouts, (FT_HANDLE h, DWORD rd, DWORD wr), d->read_timeout = rd; d->write_timeout = wr)
SETTER(FT_SetEventNotification, (FT_HANDLE h, DWORD mask, void *event), (void)event; d->events = mask)
SETTER(FT_SetLatencyTimer, (FT_HANDLE h, unsigned char latency), if (latency < 2) return FT_INVALID_PARAMETER; d->latency = latency)
SETTER(FT_GetLatencyTimer, (FT_HANDLE h, unsigned char *latency), *latency = d->latency)
SETTER(FT_GetBitMode, (FT_HANDLE h, unsigned char *mode), *mode = d->bitmode)
SETTER(FT_SetDeadmanTimeout, (FT_HANDLE h, DWORD ms), d->deadman = ms)
SETTER(FT_SetResetPipeRetryCount, (FT_HANDLE h, DWORD count), d->retries = count)
SETTER(FT_SetUSBParameters, (FT_HANDLE h, DWORD in, DWORD out), (void)out; d->usbsize = in)
SETTER(FT_SetDtr, (FT_HANDLE h), d->dtr = 1)
SETTER(FT_ClrDtr, (FT_HANDLE h), d->dtr = 0)
SETTER(FT_SetRts, (FT_HANDLE h), d->rts = 1)
SETTER(FT_ClrRts, (FT_HANDLE h), d->rts = 0)
SETTER(FT_GetDriverVersion, (FT_HANDLE h, DWORD *version), *version = 0x00021214)
SETTER(FT_GetComPortNumber, (FT_HANDLE h, int32_t *port), *port = -1)
SETTER(FT_StopInTask, (FT_HANDLE h), (void)0)
SETTER(FT_RestartInTask, (FT_HANDLE h), (void)0)
SETTER(FT_ResetPort, (FT_HANDLE h), (void)0)
SETTER(FT_CyclePort, (FT_HANDLE h), (void)0)
SETTER(FT_ResetDevice, (FT_HANDLE h),
       d->baud = 9600; d->bits = 8; d->stop = 0; d->parity = 0; d->flow = 0; d->dtr = 0; d->rts = 0)
SETTER(FT_GetModemStatus, (FT_HANDLE h, DWORD *status),
       *status = (d->rts ? 0x10 : 0) | (d->dtr ? 0x20 : 0) | (d->sock >= 0 ? 0x80 : 0))
SETTER(FT_GetDeviceInfo, (FT_HANDLE h, DWORD *type, DWORD *id, char *serial, char *description, void *dummy),
       (void)dummy; *type = 5; *id = d->cfg.id; strcpy(serial, d->cfg.serial); strcpy(description, d->cfg.description))

DWORD FT_Rescan(void) { return FT_OK; }

DWORD FT_Reload(unsigned short vid, unsigned short pid) { (void)vid; (void)pid; return FT_OK; }

/* Which VID/PID the driver looks for: devices of other ids are still listed by this stand-in. */
DWORD FT_SetVIDPID(DWORD vid, DWORD pid) { (void)vid; (void)pid; return FT_OK; }

DWORD FT_GetQueueStatus(FT_HANDLE h, DWORD *rx)
{
    device_t *d = dev(h);
    if (!d) return FT_INVALID_HANDLE;
    pthread_mutex_lock(&d->lock);
    pull(d, 0);
    *rx = d->rxlen;
    pthread_mutex_unlock(&d->lock);
    return FT_OK;
}

DWORD FT_GetStatus(FT_HANDLE h, DWORD *rx, DWORD *tx, DWORD *events)
{
    DWORD status = FT_GetQueueStatus(h, rx);
    *tx = 0;
    *events = 0;
    return status;
}

/* Waits up to the read timeout for the bytes asked for, then returns what there is. */
DWORD FT_Read(FT_HANDLE h, unsigned char *buffer, DWORD count, DWORD *read)
{
    device_t *d = dev(h);
    if (!d) return FT_INVALID_HANDLE;
    pthread_mutex_lock(&d->lock);
    if (d->rxlen < count) pull(d, d->read_timeout ? (int)d->read_timeout : -1);
    *read = d->rxlen < count ? d->rxlen : count;
    memcpy(buffer, d->rx, *read);
    memmove(d->rx, d->rx + *read, d->rxlen - *read);
    d->rxlen -= *read;
    pthread_mutex_unlock(&d->lock);
    return FT_OK;
}

/* With no device behind the chip the bytes are sent nowhere, as on a cable with nothing on it. */
DWORD FT_Write(FT_HANDLE h, const unsigned char *buffer, DWORD count, DWORD *written)
{
    device_t *d = dev(h);
    DWORD done = 0;
    if (!d) return FT_INVALID_HANDLE;
    pthread_mutex_lock(&d->lock);
    while (d->sock >= 0 && done < count) {
        ssize_t n = send(d->sock, buffer + done, count - done, MSG_NOSIGNAL);
        if (n <= 0) { close(d->sock); d->sock = -1; break; }
        done += (DWORD)n;
    }
    *written = count;
    pthread_mutex_unlock(&d->lock);
    return FT_OK;
}

DWORD FT_Purge(FT_HANDLE h, DWORD mask)
{
    device_t *d = dev(h);
    if (!d) return FT_INVALID_HANDLE;
    pthread_mutex_lock(&d->lock);
    if (mask & 1) { pull(d, 0); d->rxlen = 0; }
    pthread_mutex_unlock(&d->lock);
    return FT_OK;
}

static FILE *user_area(device_t *d)
{
    FILE *f = fopen(d->cfg.uafile, "r+b");
    if (!f && (f = fopen(d->cfg.uafile, "w+b"))) {
        unsigned char zero[UA_SIZE] = {0};
        fwrite(zero, 1, UA_SIZE, f);
    }
    if (f) fseek(f, 0, SEEK_END);
    return f;
}

DWORD FT_EE_UASize(FT_HANDLE h, DWORD *size)
{
    device_t *d = dev(h);
    FILE *f;
    if (!d) return FT_INVALID_HANDLE;
    if (!(f = user_area(d))) return FT_EEPROM_READ_FAILED;
    *size = (DWORD)ftell(f);
    fclose(f);
    return FT_OK;
}

DWORD FT_EE_UARead(FT_HANDLE h, unsigned char *data, DWORD length, DWORD *read)
{
    device_t *d = dev(h);
    FILE *f;
    long size;
    if (!d) return FT_INVALID_HANDLE;
    if (!(f = user_area(d))) return FT_EEPROM_READ_FAILED;
    size = ftell(f);
    rewind(f);
    *read = (DWORD)fread(data, 1, length < (DWORD)size ? length : (DWORD)size, f);
    fclose(f);
    return FT_OK;
}

DWORD FT_EE_UAWrite(FT_HANDLE h, const unsigned char *data, DWORD length)
{
    device_t *d = dev(h);
    FILE *f;
    if (!d) return FT_INVALID_HANDLE;
    if (!(f = user_area(d))) return FT_EEPROM_WRITE_FAILED;
    if ((long)length > ftell(f)) { fclose(f); return FT_INVALID_PARAMETER; }
    rewind(f);
    fwrite(data, 1, length, f);
    fclose(f);
    return FT_OK;
}

/* Windows' loader calls: FTD2XX.DLL is this library. */
void *LoadLibrary(const char *name)
{
    Dl_info self;
    (void)name;
    if (!dladdr((void *)LoadLibrary, &self)) return NULL;
    return dlopen(self.dli_fname, RTLD_NOW);
}

void *GetProcAddress(void *module, const char *name) { return dlsym(module, name); }

/* A pty has no modem lines: the calls that set or read them succeed as on a port without them. */
int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list ap;
    void *arg;
    int result;
    va_start(ap, request);
    arg = va_arg(ap, void *);
    va_end(ap);
    if (!real_ioctl) real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    result = real_ioctl(fd, request, arg);
    if (result < 0 && (errno == ENOTTY || errno == EINVAL) &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET) *(int *)arg = TIOCM_DSR | TIOCM_CTS | TIOCM_CD;
        return 0;
    }
    return result;
}
