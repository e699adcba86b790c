/*
 * Stand-in for the FTDI D2XX driver (ftd2xx.dll) and the kernel32 event calls
 * (CreateEventA, SetEvent, WaitForMultipleObjects), part of libwin32.so.
 * Written from RC_API_dotNet's callers (FTDIAccess.vb, FTDIReceiver.vb); the devices are
 * simulated receivers, chosen by SIM_RECEIVERS (kinds ftdi-rf, ftdi-rf-legacy, ftdi-ir;
 * default serials FTR001, FTL001, FTI001, numbered per kind), fed from KEYPAD_INPUT, and
 * every host write is logged to SIM_SENT.
 *   ftdi-rf        100000 baud, commands STX ... ETX answered by ACK; version STX z n '1' '2' ETX,
 *                  channel STX r n d d d ETX; key presses STX k n id key ETX (other modes:
 *                  frames of type e, a, m, q with the text).
 *   ftdi-rf-legacy 57600 baud, STX v '1' '0' ETX, STX c d d d ETX; key presses STX d id key ETX.
 *   ftdi-ir        19200 baud, lines "!" id text CR LF.
 */
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <unistd.h>

enum { FT_OK, FT_INVALID_HANDLE, FT_DEVICE_NOT_FOUND, FT_DEVICE_NOT_OPENED, FT_IO_ERROR,
       FT_INVALID_PARAMETER = 6 };
#define STX 2
#define ETX 3
#define ACK 6

typedef struct {
    unsigned Signature1, Signature2, Version;
    unsigned short VendorId, ProductId;
    char *Manufacturer, *ManufacturerId, *Description, *SerialNumber;
    unsigned short MaxPower, PnP, SelfPowered, RemoteWakeup;
} FT_PROGRAM_DATA;

typedef struct dev {
    char kind; /* 'r' rf, 'l' rf-legacy, 'i' ir */
    char serial[32];
    int baud, opens, readTimeout;
    unsigned char rx[16384];
    int rxlen;
    int cmdmode, polling, correct, listening, notify;
    unsigned char modes[256];
    char valid[32], channel[4];
    char input[512]; /* KEYPAD_INPUT read so far, up to offset */
    long offset;
} dev;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t cond = PTHREAD_COND_INITIALIZER; /* rx arrivals */
static dev *pool[64];
static int npool;
static dev *cur[64];
static int ncur;
static dev *handles[256]; /* handle = 0x100 + slot */
static struct { int used, signaled, manual; } events[1024]; /* handle = 0x4000 + slot */
static int feederStarted;

static const char *desc(dev *d) { return d->kind == 'i' ? "IR Receiver" : "RF Receiver"; }
static int rate(dev *d) { return d->kind == 'r' ? 100000 : d->kind == 'l' ? 57600 : 19200; }

static void signal_event(int h)
{
    if (h >= 0x4000 && h < 0x4000 + 1024 && events[h - 0x4000].used) events[h - 0x4000].signaled = 1;
}

static void rx_add(dev *d, const unsigned char *b, int n)
{
    if (d->rxlen + n > (int)sizeof d->rx) return;
    memcpy(d->rx + d->rxlen, b, n);
    d->rxlen += n;
    signal_event(d->notify);
    pthread_cond_broadcast(&cond);
}

/* A frame to the host in the receiver's own form. */
static void send_frame(dev *d, int type, const char *id, const unsigned char *p, int n)
{
    unsigned char f[300];
    int k = 0;
    if (n > 250) n = 250;
    if (d->kind == 'i') f[k++] = '!';
    else {
        f[k++] = STX;
        f[k++] = type;
        if (d->kind == 'r') f[k++] = 6 + n;
    }
    memcpy(f + k, id, 6); k += 6;
    memcpy(f + k, p, n); k += n;
    if (d->kind == 'i') { f[k++] = '\r'; f[k++] = '\n'; }
    else f[k++] = ETX;
    rx_add(d, f, k);
}

/* A keypad line: a key or text, or a raw frame (type >= 0). */
static void play(dev *d, const char *id, const char *text, int type, const unsigned char *raw, int n)
{
    int len = strlen(text);
    if (type >= 0) { send_frame(d, type, id, raw, n); return; }
    if (d->kind == 'i') { send_frame(d, 0, id, (const unsigned char *)text, len); return; }
    if (len == 1 && (d->kind == 'l' || d->modes['k'])) {
        if (d->correct && !strchr(d->valid, text[0])) return;
        send_frame(d, d->kind == 'l' ? 'd' : 'k', id, (const unsigned char *)text, 1);
        return;
    }
    if (d->kind == 'l') return;
    int t = strchr(text, '\t') && d->modes['e'] ? 'e' : d->modes['a'] ? 'a' : d->modes['m'] ? 'm'
          : d->modes['q'] ? 'q' : 0;
    if (t) send_frame(d, t, id, (const unsigned char *)text, len);
}

/* Plays the lines added to KEYPAD_INPUT since the last pass, for one listening receiver. */
static void feed(dev *d)
{
    const char *path = getenv("KEYPAD_INPUT");
    FILE *f = path ? fopen(path, "rb") : NULL;
    char line[1024];
    if (!f) return;
    if (strcmp(path, d->input)) { snprintf(d->input, sizeof d->input, "%s", path); d->offset = 0; }
    fseek(f, d->offset, SEEK_SET);
    while (fgets(line, sizeof line, f)) {
        int len = strlen(line);
        if (line[len - 1] != '\n') break; /* not yet complete */
        d->offset += len;
        while (len && (line[len - 1] == '\n' || line[len - 1] == '\r')) line[--len] = 0;
        char *s = line;
        if (*s == '@') {
            char *sp = strchr(s, ' ');
            if (!sp) continue;
            *sp = 0;
            if (strcmp(s + 1, d->serial)) continue;
            s = sp + 1;
        }
        if (!*s || *s == '#' || strlen(s) < 8 || s[6] != ' ') continue;
        char id[7];
        memcpy(id, s, 6); id[6] = 0;
        char *text = s + 7;
        unsigned char raw[256];
        int n = 0, type = -1;
        if (text[0] == '0' && text[1] == 'x' && strlen(text) >= 4 && (text[4] == 0 || text[4] == ' ')) {
            type = strtol(text + 2, NULL, 16) & 0xFF;
            char *h = text + 4, *e;
            for (long v; n < 256 && (v = strtol(h, &e, 16), e != h); h = e) raw[n++] = v;
        }
        play(d, id, text, type, raw, n);
    }
    fclose(f);
}

static void *feeder(void *unused)
{
    for (;;) {
        pthread_mutex_lock(&lock);
        for (int i = 0; i < npool; i++)
            if (pool[i]->opens && pool[i]->polling && pool[i]->listening) feed(pool[i]);
        pthread_mutex_unlock(&lock);
        usleep(50000);
    }
    return unused;
}

/* Re-reads SIM_RECEIVERS; a receiver seen before keeps its state. Called with the lock held. */
static void enumerate(void)
{
    const char *env = getenv("SIM_RECEIVERS");
    char buf[1024], *save, *item;
    int count[3] = { 0, 0, 0 };
    if (!feederStarted) {
        pthread_t t;
        feederStarted = !pthread_create(&t, NULL, feeder, NULL);
        if (feederStarted) pthread_detach(t);
    }
    ncur = 0;
    snprintf(buf, sizeof buf, "%s", env ? env : "");
    for (item = strtok_r(buf, ",", &save); item && ncur < 64; item = strtok_r(NULL, ",", &save)) {
        while (*item == ' ') item++;
        char *serial = strchr(item, ':');
        if (serial) *serial++ = 0;
        char kind = !strcmp(item, "ftdi-rf") ? 'r' : !strcmp(item, "ftdi-rf-legacy") ? 'l'
                  : !strcmp(item, "ftdi-ir") ? 'i' : 0;
        if (!kind) continue;
        int k = kind == 'r' ? 0 : kind == 'l' ? 1 : 2;
        char def[32];
        snprintf(def, sizeof def, "FT%c%03d", "RLI"[k], ++count[k]);
        if (!serial || !*serial) serial = def;
        dev *d = NULL;
        for (int i = 0; i < npool; i++)
            if (pool[i]->kind == kind && !strcmp(pool[i]->serial, serial)) d = pool[i];
        if (!d) {
            if (npool == 64) break;
            d = pool[npool++] = calloc(1, sizeof(dev));
            d->kind = kind;
            snprintf(d->serial, sizeof d->serial, "%s", serial);
            strcpy(d->channel, "001");
            d->notify = -1;
        }
        cur[ncur++] = d;
    }
}

static dev *get(int h)
{
    return h >= 0x100 && h < 0x100 + 256 ? handles[h - 0x100] : NULL;
}

static int open_dev(dev *d, int *handle)
{
    for (int i = 0; i < 256; i++)
        if (!handles[i]) {
            handles[i] = d;
            d->opens++;
            *handle = 0x100 + i;
            return FT_OK;
        }
    return FT_DEVICE_NOT_OPENED;
}

/* Number of devices (flag 0x80000000), or the description of device pArg1 (0x40000000 | 2). */
int FT_ListDevices(void *pArg1, void *pArg2, unsigned flags)
{
    int r = FT_OK;
    pthread_mutex_lock(&lock);
    if (flags & 0x80000000u) {
        enumerate();
        *(int *)pArg1 = ncur;
    } else if ((flags & 0x40000000u) && (flags & 2)) {
        unsigned i = (unsigned)(size_t)pArg1;
        if (i < (unsigned)ncur) strcpy((char *)pArg2, desc(cur[i]));
        else r = FT_DEVICE_NOT_FOUND;
    } else r = FT_INVALID_PARAMETER;
    pthread_mutex_unlock(&lock);
    return r;
}

/* Opens the first device with this description (flag 2). */
int FT_OpenEx(const char *arg, unsigned flags, int *handle)
{
    int r = FT_DEVICE_NOT_FOUND;
    pthread_mutex_lock(&lock);
    for (int i = 0; i < ncur && r == FT_DEVICE_NOT_FOUND; i++)
        if (flags == 2 && !strcmp(arg, desc(cur[i]))) r = open_dev(cur[i], handle);
    pthread_mutex_unlock(&lock);
    return r;
}

int FT_Open(int index, int *handle)
{
    int r = FT_DEVICE_NOT_FOUND;
    pthread_mutex_lock(&lock);
    if (index >= 0 && index < ncur) r = open_dev(cur[index], handle);
    pthread_mutex_unlock(&lock);
    return r;
}

int FT_Close(int h)
{
    dev *d;
    pthread_mutex_lock(&lock);
    d = get(h);
    if (d) {
        handles[h - 0x100] = NULL;
        d->opens--;
        pthread_cond_broadcast(&cond);
    }
    pthread_mutex_unlock(&lock);
    return d ? FT_OK : FT_INVALID_HANDLE;
}

int FT_EE_ReadEx(int h, FT_PROGRAM_DATA *p, char *manufacturer, char *manufacturerId,
                 char *description, char *serial)
{
    dev *d = get(h);
    if (!d) return FT_INVALID_HANDLE;
    if (p->Signature1 != 0 || p->Signature2 != 0xFFFFFFFFu) return FT_INVALID_PARAMETER;
    p->VendorId = 0x0403;
    p->ProductId = 0x6001;
    strcpy(manufacturer, "FTDI");
    strcpy(manufacturerId, "FT");
    strcpy(description, desc(d));
    strcpy(serial, d->serial);
    return FT_OK;
}

/* The user area holds the receiver id. */
int FT_EE_UARead(int h, char *data, int length, int *read)
{
    dev *d = get(h);
    if (!d) return FT_INVALID_HANDLE;
    memset(data, 0, length);
    *read = strlen(d->serial) < (size_t)length ? (int)strlen(d->serial) : length;
    memcpy(data, d->serial, *read);
    return FT_OK;
}

int FT_ResetDevice(int h) { return get(h) ? FT_OK : FT_INVALID_HANDLE; }
int FT_SetDataCharacteristics(int h, unsigned char bits, unsigned char stop, unsigned char parity)
{
    return get(h) ? FT_OK : FT_INVALID_HANDLE;
}

int FT_SetTimeouts(int h, int readTimeout, int writeTimeout)
{
    dev *d = get(h);
    if (!d) return FT_INVALID_HANDLE;
    d->readTimeout = readTimeout;
    return FT_OK;
}

int FT_SetBaudRate(int h, int baud)
{
    dev *d = get(h);
    if (!d) return FT_INVALID_HANDLE;
    d->baud = baud;
    return FT_OK;
}

/* Mask 1 empties the receive buffer, 2 the transmit buffer (always empty here). */
int FT_Purge(int h, int mask)
{
    dev *d;
    pthread_mutex_lock(&lock);
    d = get(h);
    if (d && (mask & 1)) d->rxlen = 0;
    pthread_mutex_unlock(&lock);
    return d ? FT_OK : FT_INVALID_HANDLE;
}

int FT_SetEventNotification(int h, int mask, int event)
{
    dev *d;
    pthread_mutex_lock(&lock);
    d = get(h);
    if (d) {
        d->notify = (mask & 1) ? event : -1;
        d->listening = d->polling && d->notify != -1;
        if (d->rxlen) signal_event(d->notify);
    }
    pthread_mutex_unlock(&lock);
    return d ? FT_OK : FT_INVALID_HANDLE;
}

static void log_sent(dev *d, const unsigned char *b, int n)
{
    const char *path = getenv("SIM_SENT");
    FILE *f = path && *path ? fopen(path, "a") : NULL;
    if (!f) return;
    fprintf(f, "%s ", d->serial);
    for (int i = 0; i < n; i++) fprintf(f, "%02X", b[i]);
    fprintf(f, "\n");
    fclose(f);
}

/* One command, STX c ... ETX, as the receiver's firmware handles it. */
static void command(dev *d, const unsigned char *c, int n)
{
    unsigned char r[8];
    if (n < 2) return;
    if (d->kind == 'r') {
        rx_add(d, (const unsigned char[]){ ACK }, 1);
        if (c[0] == 'p' && n >= 3) {
            if (c[1] == 'c') d->cmdmode = c[2] == '0';
            else if (c[1] == '3') { memset(d->modes, c[2] == '1', sizeof d->modes); d->correct = 0; }
            else if (c[1] == 'd' && c[2] == '1' && n >= 4 && c[3] >= '0' && c[3] - '0' <= n - 4 && c[3] - '0' < 32) {
                d->modes['d'] = 1; d->correct = 1;
                memcpy(d->valid, c + 4, c[3] - '0'); d->valid[c[3] - '0'] = 0;
            } else d->modes[c[1]] = c[2] == '1';
            if (c[1] == 'd' && c[2] == '0') d->correct = 0;
        } else if (c[0] == 'v') {
            memcpy(r, (const unsigned char[]){ STX, 'z', 2, '1', '2', ETX }, 6);
            rx_add(d, r, 6);
        }
        d->polling = 0;
        for (int i = 0; i < 256 && !d->cmdmode; i++) d->polling |= d->modes[i];
    } else if (c[0] == 'p') {
        d->polling = c[1] == '1' || c[1] == '2';
        d->correct = c[1] == '2' && n >= 3 && c[2] >= '0' && c[2] - '0' <= n - 3 && c[2] - '0' < 32;
        if (d->correct) { memcpy(d->valid, c + 3, c[2] - '0'); d->valid[c[2] - '0'] = 0; }
    } else if (c[0] == 'v' && d->kind == 'l') {
        memcpy(r, (const unsigned char[]){ STX, 'v', '1', '0', ETX }, 5);
        rx_add(d, r, 5);
    }
    if (c[0] == 'c' && d->kind != 'i') {
        if (c[1] == '0' && n >= 5) memcpy(d->channel, c + 2, 3);
        else if (c[1] == '1') {
            int k = 0;
            r[k++] = STX;
            if (d->kind == 'r') { r[k++] = 'r'; r[k++] = 3; } else r[k++] = 'c';
            memcpy(r + k, d->channel, 3); k += 3;
            r[k++] = ETX;
            rx_add(d, r, k);
        }
    }
    if (!d->polling) d->listening = 0;
}

/* Commands reach the receiver only at its own baud rate. */
int FT_Write(int h, unsigned char *buf, int n, int *written)
{
    dev *d;
    pthread_mutex_lock(&lock);
    d = get(h);
    if (d) {
        log_sent(d, buf, n);
        for (int i = 0; i < n && d->baud == rate(d); i++)
            if (buf[i] == STX) {
                int j = i + 1;
                while (j < n && buf[j] != ETX) j++;
                if (j < n) command(d, buf + i + 1, j - i - 1);
                i = j;
            }
        *written = n;
    }
    pthread_mutex_unlock(&lock);
    return d ? FT_OK : FT_INVALID_HANDLE;
}

/* Waits up to the read timeout for n bytes and returns what has come. */
int FT_Read(int h, unsigned char *buf, int n, int *got)
{
    dev *d;
    struct timespec until;
    pthread_mutex_lock(&lock);
    d = get(h);
    if (d) {
        clock_gettime(CLOCK_REALTIME, &until);
        until.tv_sec += d->readTimeout / 1000;
        until.tv_nsec += (d->readTimeout % 1000) * 1000000L;
        if (until.tv_nsec >= 1000000000L) { until.tv_sec++; until.tv_nsec -= 1000000000L; }
        while (get(h) == d && d->rxlen < n && pthread_cond_timedwait(&cond, &lock, &until) == 0)
            ;
        *got = d->rxlen < n ? d->rxlen : n;
        memcpy(buf, d->rx, *got);
        memmove(d->rx, d->rx + *got, d->rxlen - *got);
        d->rxlen -= *got;
    }
    pthread_mutex_unlock(&lock);
    return d ? FT_OK : FT_INVALID_HANDLE;
}

/* kernel32 events */
void *CreateEventA(void *attributes, int manualReset, int initialState, const char *name)
{
    long h = 0;
    pthread_mutex_lock(&lock);
    for (int i = 0; i < 1024 && !h; i++)
        if (!events[i].used) {
            events[i].used = 1;
            events[i].manual = manualReset;
            events[i].signaled = initialState;
            h = 0x4000 + i;
        }
    pthread_mutex_unlock(&lock);
    return (void *)h;
}

int SetEvent(int h)
{
    pthread_mutex_lock(&lock);
    signal_event(h);
    pthread_mutex_unlock(&lock);
    return h >= 0x4000 && h < 0x4000 + 1024;
}

/* Returns 0 + the index of a signalled event (WaitAll false; 0 when all are, WaitAll true), 0x102
 * on a timeout, or WAIT_FAILED when a signal interrupts the wait (as the runtime does to abort
 * the waiting thread). Looks every 10 ms. */
unsigned WaitForMultipleObjects(int count, const int *h, int waitAll, unsigned ms)
{
    struct timespec slice = { 0, 10000000L };
    for (unsigned waited = 0;; waited += 10) {
        unsigned r = 0x102;
        int all = 1;
        pthread_mutex_lock(&lock);
        for (int i = 0; i < count; i++) {
            int e = h[i] - 0x4000, on = e >= 0 && e < 1024 && events[e].signaled;
            all &= on;
            if (on && r == 0x102) r = i;
        }
        if (waitAll ? all : r != 0x102)
            for (int i = 0; i < count; i++) {
                int e = h[i] - 0x4000;
                if (e >= 0 && e < 1024 && !events[e].manual && (waitAll || i == (int)r)) events[e].signaled = 0;
            }
        pthread_mutex_unlock(&lock);
        if (waitAll ? all : r != 0x102) return waitAll ? 0 : r;
        if (ms != 0xFFFFFFFFu && waited >= ms) return 0x102;
        if (nanosleep(&slice, NULL)) return 0xFFFFFFFFu;
    }
}
