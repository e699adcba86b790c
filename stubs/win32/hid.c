/*
 * stubs/win32/hid.c - stand-in for the parts of the Windows DLLs kernel32.dll, setupapi.dll and
 * hid.dll that DalveRix calls (CreateFileA, ReadFile, WriteFile, CloseHandle, GetCurrentThread,
 * SetThreadPriority; SetupDiGetClassDevsA, SetupDiEnumDeviceInterfaces,
 * SetupDiGetDeviceInterfaceDetailA, SetupDiDestroyDeviceInfoList; HidD_GetHidGuid,
 * HidD_GetAttributes, HidD_GetSerialNumberString). Built into libwin32.so; DalveRix.dll.config
 * maps the DLL names to it.
 *
 * Behind them sit simulated USB HID receivers:
 * - SIM_RECEIVERS (re-read at each SetupDiGetClassDevsA): comma-separated kind[:serial] items;
 *   kinds "hid" (current receiver, default serial HID001, HID002, ...) and "hid-legacy" (legacy
 *   receiver, default LEG001, ...); other kinds are ignored. Unset: one "hid".
 * - A current receiver answers every command with an ACK (0x06): v 0 with version 'z' 2.9, c 1
 *   with channel 'r' (001 until set by c 0 ddd), u 1 with its 32-byte user area 'u', and keeps the
 *   polling modes (p <mode> 1|0, p 3 0 all off, p c 0|1 command or data mode, p d 1 n answers).
 * - KEYPAD_INPUT names a text file, one keypad press a line: "[@serial] <6-char keypad id> <key or
 *   text>" or "<id> 0x<TT> <hex bytes>" (a raw frame of type TT, payload from frame byte 9). A
 *   receiver plays new lines every 50 ms while it polls (current: data mode with a mode on;
 *   legacy: while open). A plain line becomes the frame the receiver's modes give: user data 'e'
 *   (text with tabs), an advanced mode's frame, question 'q' (0x80 messages past 16 characters),
 *   key 'k', multi-digit 'm', alpha 'a'. A legacy receiver sends "<id><key>\r\n" (raw: the type
 *   byte, id and payload as text).
 * - SIM_SENT: every frame the host writes is appended as "<serial> <hex bytes>".
 */
#include <ctype.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <time.h>
#include <unistd.h>

typedef int BOOL;
typedef unsigned char BOOLEAN;
typedef uint32_t DWORD;
typedef void *HANDLE;
typedef struct { uint32_t d1; uint16_t d2, d3; uint8_t d4[8]; } GUID;
typedef struct { DWORD cbSize; GUID InterfaceClassGuid; DWORD Flags; uintptr_t Reserved; } SP_DEVICE_INTERFACE_DATA;
typedef struct { DWORD Size; uint16_t VendorID, ProductID, VersionNumber; } HIDD_ATTRIBUTES;
typedef struct { DWORD cbSize; char DevicePath[1]; } SP_DEVICE_INTERFACE_DETAIL_DATA_A;

#define INVALID_HANDLE_VALUE ((HANDLE)(intptr_t)-1)
#define GENERIC_READ 0x80000000u
#define GENERIC_WRITE 0x40000000u
#define DIGCF_DEVICEINTERFACE 0x10
#define VENDOR_ID 0x04D8
#define PRODUCT_ID 0xFEA1
#define LEGACY_PRODUCT_ID 0xFEA0
#define REPORT 65
#define MAXDEV 32
#define MAXHANDLE 4096
#define MAXQUEUE 256

static const GUID hid_guid = { 0x4D1E55B2, 0xF16F, 0x11CF, { 0x88, 0xCB, 0x00, 0x11, 0x11, 0x00, 0x00, 0x30 } };

struct dev {
    char serial[32];
    int legacy;
    char path[160];
    char channel[4];
    char user_area[33];
    int data_mode;
    unsigned char modes[256];
    char answers[16];
    int nanswers;
    char input[512];
    long offset;
};

struct handle {
    struct dev *dev;
    int closed, readable, writable;
    unsigned char queue[MAXQUEUE][REPORT];
    int head, count;
};

struct devset { int n; struct dev *dev[MAXDEV]; };

static struct dev devs[MAXDEV];
static int ndevs;
static struct handle *handles[MAXHANDLE];
static int nhandles;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t cond = PTHREAD_COND_INITIALIZER;
static pthread_t player;
static int player_started;

static struct handle *get_handle(HANDLE h)
{
    intptr_t i = (intptr_t)h - 0x1000;
    return (i >= 0 && i < nhandles && !handles[i]->closed) ? handles[i] : NULL;
}

/* Queues one input report [0][length][frame] on every open read handle of the receiver. */
static void push(struct dev *d, const unsigned char *frame, int len)
{
    for (int i = 0; i < nhandles; i++) {
        struct handle *h = handles[i];
        if (h->dev != d || h->closed || !h->readable || h->count == MAXQUEUE)
            continue;
        unsigned char *r = h->queue[(h->head + h->count++) % MAXQUEUE];
        memset(r, 0, REPORT);
        r[1] = (unsigned char)len;
        memcpy(r + 2, frame, len);
    }
    pthread_cond_broadcast(&cond);
}

/* A frame STX type 0 id(6) payload ETX, as the receiver sends keypad traffic. */
static void push_keypad(struct dev *d, int type, const char *id, const unsigned char *payload, int n)
{
    unsigned char f[REPORT - 2] = { 2, (unsigned char)type, 0 };
    if (n > (int)sizeof f - 10)
        n = sizeof f - 10;
    memcpy(f + 3, id, 6);
    memcpy(f + 9, payload, n);
    f[9 + n] = 3;
    push(d, f, 10 + n);
}

/* A text of up to 16 characters, space-padded, at frame bytes 11-26. */
static void push_text(struct dev *d, int type, const char *id, const char *text, int width)
{
    unsigned char p[18] = { 0 };
    memset(p + 2, ' ', width);
    memcpy(p + 2, text, strlen(text) < (size_t)width ? strlen(text) : (size_t)width);
    push_keypad(d, type, id, p, 18);
}

/* A multi-packet message: header 00 00 (length as 4 digits, code), 16-byte packets 1..n, then
 * FF FF with the modulo-256 sum of the bytes at frame byte 14. */
static void push_packets(struct dev *d, int type, const char *id, const char *text)
{
    int len = strlen(text), sum = 0;
    unsigned char p[18];
    if (len > 9999)
        len = 9999;
    memset(p, 0, sizeof p);
    char header[24];
    snprintf(header, sizeof header, "%04d00000000", len);
    memcpy(p + 2, header, 12);
    push_keypad(d, type, id, p, 18);
    for (int k = 1; (k - 1) * 16 < len; k++) {
        memset(p, 0, sizeof p);
        p[0] = k / 100;
        p[1] = k % 100;
        for (int j = 0; j < 16 && (k - 1) * 16 + j < len; j++)
            sum += p[2 + j] = text[(k - 1) * 16 + j];
        push_keypad(d, type, id, p, 18);
    }
    memset(p, 0, sizeof p);
    p[0] = p[1] = 0xFF;
    p[5] = sum % 256;
    push_keypad(d, type, id, p, 18);
}

/* Legacy receivers send ASCII text; each report's last two bytes are CR LF. */
static void push_legacy(struct dev *d, const unsigned char *text, int n)
{
    unsigned char f[REPORT - 2];
    for (int at = 0; at < n; at += REPORT - 4) {
        int k = n - at < REPORT - 4 ? n - at : REPORT - 4;
        memcpy(f, text + at, k);
        f[k] = '\r';
        f[k + 1] = '\n';
        push(d, f, k + 2);
    }
}

static int hexval(int c)
{
    return isdigit(c) ? c - '0' : tolower(c) - 'a' + 10;
}

static void play_line(struct dev *d, char *line)
{
    line[strcspn(line, "\r\n")] = 0;
    if (line[0] == '@') {
        size_t k = strcspn(line + 1, " ");
        if (k != strlen(d->serial) || strncmp(line + 1, d->serial, k) != 0 || !line[k + 1])
            return;
        line += k + 2;
    }
    if (!line[0] || line[0] == '#' || strlen(line) < 8 || line[6] != ' ')
        return;
    char id[7];
    memcpy(id, line, 6);
    id[6] = 0;
    char *text = line + 7;
    if (text[0] == '0' && text[1] == 'x' && isxdigit((unsigned char)text[2]) && isxdigit((unsigned char)text[3]) && (!text[4] || text[4] == ' ')) {
        unsigned char raw[256];
        int n = 0;
        raw[n++] = hexval(text[2]) * 16 + hexval(text[3]);
        memcpy(raw + n, id, 6);
        n += 6;
        for (char *s = text + 4; *s && n < (int)sizeof raw; s++)
            if (isxdigit((unsigned char)s[0]) && isxdigit((unsigned char)s[1])) {
                raw[n++] = hexval(s[0]) * 16 + hexval(s[1]);
                s++;
            }
        if (d->legacy)
            push_legacy(d, raw, n);
        else
            push_keypad(d, raw[0], id, raw + 7, n - 7);
        return;
    }
    if (d->legacy) {
        char f[7];
        memcpy(f, id, 6);
        f[6] = text[0];
        push_legacy(d, (unsigned char *)f, 7);
        return;
    }
    static const unsigned char adv_modes[] = { 0x90, 0x86, 0x89, 0x8A, 0x8B, 0x8C, 0x8E, 0x8F, 0x85, 0x79, 0x78 };
    int adv = 0, len = strlen(text);
    for (size_t i = 0; i < sizeof adv_modes && !adv; i++)
        if (d->modes[adv_modes[i]])
            adv = adv_modes[i];
    int key = d->modes['k'] || d->nanswers;
    if (d->modes['e'] && strchr(text, '\t'))
        push_packets(d, 'e', id, text);
    else if (adv == 0x90)
        push_text(d, 0x90, id, text, 15);
    else if (adv == 0x86)
        push_packets(d, 0x86, id, text);
    else if (adv)
        push_text(d, adv, id, text, 16);
    else if (d->modes[0x80] && len > 16)
        push_packets(d, 0x80, id, text);
    else if (d->modes['q'])
        push_text(d, 'q', id, text, 16);
    else if (key && len == 1)
        push_keypad(d, 'k', id, (unsigned char *)text, 1);
    else if (d->modes['m'])
        push_text(d, 'm', id, text, 16);
    else if (d->modes['a'])
        push_text(d, 'a', id, text, 16);
    else if (key)
        push_keypad(d, 'k', id, (unsigned char *)text, 1);
}

static int is_open(struct dev *d)
{
    for (int i = 0; i < nhandles; i++)
        if (handles[i]->dev == d && !handles[i]->closed && handles[i]->readable)
            return 1;
    return 0;
}

static int is_polling(struct dev *d)
{
    if (!is_open(d))
        return 0;
    if (d->legacy)
        return 1;
    if (!d->data_mode)
        return 0;
    for (int i = 0; i < 256; i++)
        if (d->modes[i])
            return 1;
    return d->nanswers > 0;
}

/* Plays the keypad lines added to KEYPAD_INPUT since the last look, for each polling receiver. */
static void *play(void *unused)
{
    char line[1024];
    for (;;) {
        usleep(50000);
        pthread_mutex_lock(&lock);
        const char *input = getenv("KEYPAD_INPUT");
        for (int i = 0; input && i < ndevs; i++) {
            struct dev *d = &devs[i];
            if (strcmp(d->input, input) != 0) {
                snprintf(d->input, sizeof d->input, "%s", input);
                d->offset = 0;
            }
            FILE *f;
            if (!is_polling(d) || !(f = fopen(input, "r")))
                continue;
            fseek(f, d->offset, SEEK_SET);
            while (fgets(line, sizeof line, f) && strchr(line, '\n')) {
                d->offset = ftell(f);
                play_line(d, line);
            }
            fclose(f);
        }
        pthread_mutex_unlock(&lock);
    }
    return NULL;
}

static void log_sent(struct dev *d, const unsigned char *frame, int len)
{
    const char *sent = getenv("SIM_SENT");
    FILE *f;
    if (!sent || !*sent || !(f = fopen(sent, "a")))
        return;
    fprintf(f, "%s ", d->serial);
    for (int i = 0; i < len; i++)
        fprintf(f, "%02X", frame[i]);
    fprintf(f, "\n");
    fclose(f);
}

/* A current receiver's answer to one command frame STX cmd ... ETX. */
static void command(struct dev *d, const unsigned char *f, int len)
{
    unsigned char reply[40] = { 2, 0, 0 };
    if (len < 4 || f[0] != 2 || f[len - 1] != 3) {
        reply[0] = 0x15;
        push(d, reply, 1);
        return;
    }
    switch (f[1]) {
    case 'p':
        if (f[2] == 'c')
            d->data_mode = f[3] == '1';
        else if (f[2] == '3' && len == 5) {
            memset(d->modes, f[3] == '1', sizeof d->modes);
            d->nanswers = 0;
        } else if (f[2] == 'd' && len >= 6) {
            d->nanswers = f[4] - '0' < 0 ? 0 : f[4] - '0' > len - 6 ? len - 6 : f[4] - '0';
            memcpy(d->answers, f + 5, d->nanswers > 16 ? 16 : d->nanswers);
        } else
            d->modes[f[2]] = f[3] == '1';
        break;
    case 'c':
        if (f[2] == '0' && len >= 7)
            memcpy(d->channel, f + 3, 3);
        else if (f[2] == '1') {
            reply[1] = 'r';
            memcpy(reply + 3, d->channel, 3);
            reply[6] = 3;
            push(d, reply, 7);
        }
        break;
    case 'v':
        memcpy(reply + 1, "z\0" "29\3", 5);
        push(d, reply, 6);
        break;
    case 'u':
        reply[1] = 'u';
        memcpy(reply + 3, d->user_area, 32);
        reply[35] = 3;
        push(d, reply, 36);
        break;
    case 'T':
        break;
    default:
        reply[0] = 0x15;
        push(d, reply, 1);
        return;
    }
    reply[0] = 6;
    push(d, reply, 1);
}

static struct dev *find_or_add(const char *serial, int legacy)
{
    for (int i = 0; i < ndevs; i++)
        if (strcmp(devs[i].serial, serial) == 0)
            return &devs[i];
    if (ndevs == MAXDEV)
        return NULL;
    struct dev *d = &devs[ndevs++];
    memset(d, 0, sizeof *d);
    snprintf(d->serial, sizeof d->serial, "%s", serial);
    d->legacy = legacy;
    snprintf(d->path, sizeof d->path, "\\\\?\\hid#vid_%04x&pid_%04x#%s#{4d1e55b2-f16f-11cf-88cb-001111000030}", VENDOR_ID, legacy ? LEGACY_PRODUCT_ID : PRODUCT_ID, serial);
    strcpy(d->channel, "001");
    snprintf(d->user_area, sizeof d->user_area, "%-32.32s", serial);
    d->data_mode = 1;
    return d;
}

/* ---- setupapi.dll ---- */

void *SetupDiGetClassDevsA(const GUID *guid, const char *enumerator, void *parent, DWORD flags)
{
    struct devset *set = calloc(1, sizeof *set);
    const char *list = getenv("SIM_RECEIVERS");
    char items[1024], *save = NULL;
    int count[2] = { 0, 0 };
    snprintf(items, sizeof items, "%s", list ? list : "hid,RRRF-04");
    pthread_mutex_lock(&lock);
    if (!player_started)
        player_started = pthread_create(&player, NULL, play, NULL) == 0;
    for (char *item = strtok_r(items, ",", &save); item && memcmp(guid, &hid_guid, sizeof *guid) == 0 && (flags & DIGCF_DEVICEINTERFACE); item = strtok_r(NULL, ",", &save)) {
        while (*item == ' ')
            item++;
        char *serial = strchr(item, ':'), name[32];
        if (serial)
            *serial++ = 0;
        int legacy = strcmp(item, "hid-legacy") == 0;
        if (!legacy && strcmp(item, "hid") != 0)
            continue;
        snprintf(name, sizeof name, "%s%03d", legacy ? "LEG" : "HID", ++count[legacy]);
        struct dev *d = find_or_add(serial && *serial ? serial : name, legacy);
        if (d && set->n < MAXDEV)
            set->dev[set->n++] = d;
    }
    pthread_mutex_unlock(&lock);
    return set;
}

BOOL SetupDiEnumDeviceInterfaces(void *set, void *info, const GUID *guid, DWORD index, SP_DEVICE_INTERFACE_DATA *data)
{
    struct devset *s = set;
    if (!s || index >= (DWORD)s->n || data->cbSize != sizeof *data)
        return 0;
    data->InterfaceClassGuid = hid_guid;
    data->Flags = 1;
    data->Reserved = (uintptr_t)s->dev[index];
    return 1;
}

BOOL SetupDiGetDeviceInterfaceDetailA(void *set, SP_DEVICE_INTERFACE_DATA *data, SP_DEVICE_INTERFACE_DETAIL_DATA_A *detail, DWORD size, DWORD *required, void *info)
{
    struct dev *d = (struct dev *)data->Reserved;
    DWORD need = 4 + strlen(d->path) + 1;
    if (required)
        *required = need;
    if (!detail || size < need || detail->cbSize != sizeof *detail)
        return 0;
    strcpy(detail->DevicePath, d->path);
    return 1;
}

BOOL SetupDiDestroyDeviceInfoList(void *set)
{
    free(set);
    return 1;
}

/* ---- hid.dll ---- */

void HidD_GetHidGuid(GUID *guid)
{
    *guid = hid_guid;
}

BOOLEAN HidD_GetAttributes(HANDLE h, HIDD_ATTRIBUTES *attributes)
{
    pthread_mutex_lock(&lock);
    struct handle *x = get_handle(h);
    if (x) {
        attributes->VendorID = VENDOR_ID;
        attributes->ProductID = x->dev->legacy ? LEGACY_PRODUCT_ID : PRODUCT_ID;
        attributes->VersionNumber = 0x0100;
    }
    pthread_mutex_unlock(&lock);
    return x != NULL;
}

BOOLEAN HidD_GetSerialNumberString(HANDLE h, uint16_t *buffer, DWORD length)
{
    pthread_mutex_lock(&lock);
    struct handle *x = get_handle(h);
    int ok = x && (strlen(x->dev->serial) + 1) * 2 <= length;
    for (size_t i = 0; ok && i <= strlen(x->dev->serial); i++)
        buffer[i] = (unsigned char)x->dev->serial[i];
    pthread_mutex_unlock(&lock);
    return ok;
}

/* ---- kernel32.dll ---- */

HANDLE CreateFileA(const char *name, DWORD access, DWORD share, void *security, DWORD disposition, DWORD flags, HANDLE template_file)
{
    HANDLE result = INVALID_HANDLE_VALUE;
    pthread_mutex_lock(&lock);
    for (int i = 0; i < ndevs && nhandles < MAXHANDLE; i++) {
        if (strcasecmp(devs[i].path, name) != 0)
            continue;
        struct handle *h = calloc(1, sizeof *h);
        h->dev = &devs[i];
        h->readable = (access & GENERIC_READ) != 0;
        h->writable = (access & GENERIC_WRITE) != 0;
        handles[nhandles] = h;
        result = (HANDLE)(intptr_t)(0x1000 + nhandles++);
        break;
    }
    pthread_mutex_unlock(&lock);
    return result;
}

/* Blocks until the receiver has an input report, or the handle is closed. */
BOOL ReadFile(HANDLE h, void *buffer, DWORD length, DWORD *read, void *overlapped)
{
    BOOL ok = 0;
    pthread_mutex_lock(&lock);
    struct handle *x = get_handle(h);
    if (read)
        *read = 0;
    if (x && x->readable && length >= REPORT) {
        /* waits at most about 100 ms; no report then is a read of 0 bytes */
        struct timespec until;
        clock_gettime(CLOCK_REALTIME, &until);
        until.tv_nsec += 100000000;
        if (until.tv_nsec >= 1000000000) {
            until.tv_sec++;
            until.tv_nsec -= 1000000000;
        }
        while (!x->closed && x->count == 0 && pthread_cond_timedwait(&cond, &lock, &until) == 0)
            ;
        if (!x->closed && x->count == 0)
            ok = 1;
        else if (!x->closed) {
            memcpy(buffer, x->queue[x->head], REPORT);
            x->head = (x->head + 1) % MAXQUEUE;
            x->count--;
            if (read)
                *read = REPORT;
            ok = 1;
        }
    }
    pthread_mutex_unlock(&lock);
    return ok;
}

/* Takes one output report [0][length][frame]: logs the frame, and a current receiver answers it. */
BOOL WriteFile(HANDLE h, const void *buffer, DWORD length, DWORD *written, void *overlapped)
{
    const unsigned char *r = buffer;
    pthread_mutex_lock(&lock);
    struct handle *x = get_handle(h);
    int ok = x && x->writable && length == REPORT && r[0] == 0;
    if (ok) {
        int len = r[1] > REPORT - 2 ? REPORT - 2 : r[1];
        log_sent(x->dev, r + 2, len);
        if (!x->dev->legacy)
            command(x->dev, r + 2, len);
    }
    if (written)
        *written = ok ? REPORT : 0;
    pthread_mutex_unlock(&lock);
    return ok;
}

BOOL CloseHandle(HANDLE h)
{
    pthread_mutex_lock(&lock);
    struct handle *x = get_handle(h);
    if (x)
        x->closed = 1;
    pthread_cond_broadcast(&cond);
    pthread_mutex_unlock(&lock);
    return x != NULL;
}

HANDLE GetCurrentThread(void)
{
    return (HANDLE)(intptr_t)-2;
}

BOOL SetThreadPriority(HANDLE thread, int priority)
{
    return thread != NULL;
}
