/* Stand-in for the FTDI D2XX driver, the recording oximeter behind it and the kernel32/user32
 * calls of AppOximetry and SolroTia, for runs and tests on this machine (Mono on Linux). Not the real
 * driver: no USB, no serial line; a single-threaded model of the device answers every write at
 * once from the recordings in a small text file.
 *
 * Build:  gcc -shared -fPIC -O2 -o libftd2xx.so ftd2xx.c
 * Use:    libftd2xx.so and AppOximetry.dll.config beside AppOximetry.dll; run mono with LANG=C.
 * Env:    FTDISTUB_DATA     recordings file (default: recordings.txt beside the .so)
 *         FTDISTUB_DEVICES  number of emulated devices (default 2: SIM00001, SIM00002)
 *         FTDISTUB_LOG      file that gets one line per clock/body/sync/erase operation and resend
 *         FTDISTUB_BADSUM   n: the n-th checksum of a download is sent off by one, once
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

#define API __attribute__((visibility("default")))

enum { FT_OK = 0, FT_INVALID_HANDLE = 1, FT_DEVICE_NOT_FOUND = 2, FT_INVALID_PARAMETER = 6 };
enum { ACK = 0x06, EOT = 0x04, NAK = 0x15 };
enum { MAX_DEV = 16, MAX_REC = 64, MAX_EVENTS = 64, QUEUE_SIZE = 4096 };
enum { MAIN_PACKET = 256, WAVE_PACKET = 256 };
enum { FT_BASE = 0x1000, EVENT_BASE = 0x200, WAIT_TIMEOUT = 258 };
enum { IDLE, START, PACKET, SUM };        /* transfer state: header sent / packet / checksum */

typedef struct {
    int number, start[6], duration, mains, flag, wave_mains;  /* start: YY MM DD hh mm ss */
    uint8_t *main, *wave;                                     /* big-endian wire bytes */
    int main_len, wave_len;
} Recording;

typedef struct {
    int count;                    /* directory size: recs[0..count) (erase sets it to 0) */
    const Recording *recs[MAX_REC];
    uint8_t cmd[8];               /* multi-byte command being collected */
    int cmd_len, cmd_need;
    int state, waveform, packet, armed, sums, bad_sum;
    const Recording *rec;
    uint8_t queue[QUEUE_SIZE];    /* bytes waiting for FT_Read */
    int queued, event;
    uint8_t clock[6], sync[2];
    int body;
} Device;

static Recording recordings[MAX_REC];
static int recording_count, device_count = 2;
static Device devices[MAX_DEV];
static struct { int used, manual, signalled; } events[MAX_EVENTS];

/* ---- data file ---------------------------------------------------------------------------- */

static void append(uint8_t **buf, int *len, uint32_t value, int bytes)
{
    *buf = realloc(*buf, *len + bytes);
    for (int i = 0; i < bytes; i++)
        (*buf)[(*len)++] = (uint8_t)(value >> (8 * (bytes - 1 - i)));
}

static int by_number_descending(const void *a, const void *b)
{
    return ((const Recording *)b)->number - ((const Recording *)a)->number;
}

static void load_recordings(void)
{
    char path[4096], line[1024];
    const char *env = getenv("FTDISTUB_DATA");
    Dl_info info;
    if (env && *env)
        snprintf(path, sizeof path, "%s", env);
    else if (dladdr(&device_count, &info) && info.dli_fname && strrchr(info.dli_fname, '/'))
        snprintf(path, sizeof path, "%.*s/recordings.txt",
                 (int)(strrchr(info.dli_fname, '/') - info.dli_fname), info.dli_fname);
    else
        snprintf(path, sizeof path, "recordings.txt");
    FILE *f = fopen(path, "r");
    if (!f) {
        fprintf(stderr, "ftd2xx stand-in: cannot read %s; the devices hold no recordings\n", path);
        return;
    }
    Recording *r = NULL;
    int in_wave = 0;
    while (fgets(line, sizeof line, f)) {
        int n, y, mo, d, h, mi, s, dur, mains, flag, pulse;
        double spo2;
        char status;
        if (line[0] == '#' || strspn(line, " \t\r\n") == strlen(line))
            continue;
        if (recording_count < MAX_REC && sscanf(line, "recording %d %d-%d-%d %d:%d:%d %d %d %d",
                                                &n, &y, &mo, &d, &h, &mi, &s, &dur, &mains, &flag) == 10) {
            r = &recordings[recording_count++];
            *r = (Recording){ .number = n, .start = { y - 2000, mo, d, h, mi, s },
                              .duration = dur, .mains = mains, .flag = flag };
            in_wave = 0;
        } else if (r && sscanf(line, "waveform %d", &r->wave_mains) == 1) {
            in_wave = 1;
        } else if (r && in_wave) {
            for (char *p = line, *end;; p = end) {
                unsigned long value = strtoul(p, &end, 10);
                if (end == p)
                    break;
                append(&r->wave, &r->wave_len, (uint32_t)value, 4);
            }
        } else if (r && sscanf(line, "%lf %d %c", &spo2, &pulse, &status) == 3) {
            append(&r->main, &r->main_len, (uint32_t)(spo2 * 10 + 0.5), 2);
            append(&r->main, &r->main_len, (uint32_t)pulse, 1);
            append(&r->main, &r->main_len, status == '-' ? 0 : (uint8_t)status, 1);
        }
    }
    fclose(f);
    qsort(recordings, recording_count, sizeof *recordings, by_number_descending);
}

__attribute__((constructor)) static void initialize(void)
{
    const char *env = getenv("FTDISTUB_DEVICES");
    int n = env && *env ? atoi(env) : 2;
    device_count = n < 0 ? 0 : n > MAX_DEV ? MAX_DEV : n;
    load_recordings();
    for (int i = 0; i < device_count; i++) {
        devices[i].count = recording_count;
        for (int j = 0; j < recording_count; j++)
            devices[i].recs[j] = &recordings[j];
    }
}

/* ---- helpers ------------------------------------------------------------------------------ */

static void sleep_ms(int ms)
{
    if (ms <= 0)
        return;
    struct timespec t = { ms / 1000, (long)(ms % 1000) * 1000000L };
    nanosleep(&t, NULL);
}

static int bcd(uint8_t b) { return (b >> 4) * 10 + (b & 15); }
static uint8_t to_bcd(int v) { return (uint8_t)((v / 10) << 4 | v % 10); }

static void log_line(const char *format, ...)
{
    const char *path = getenv("FTDISTUB_LOG");
    FILE *f = path && *path ? fopen(path, "a") : NULL;
    if (!f)
        return;
    va_list args;
    va_start(args, format);
    vfprintf(f, format, args);
    va_end(args);
    fputc('\n', f);
    fclose(f);
}

static const char *serial_of(const Device *d)
{
    static char text[16];
    snprintf(text, sizeof text, "SIM%05d", (int)(d - devices) + 1);
    return text;
}

static Device *device_of(int32_t handle)
{
    int i = handle - FT_BASE;
    return i >= 0 && i < device_count ? &devices[i] : NULL;
}

static int event_slot(intptr_t handle)
{
    intptr_t i = handle - EVENT_BASE;
    return i >= 0 && i < MAX_EVENTS && events[i].used ? (int)i : -1;
}

static void reset_protocol(Device *d)
{
    d->cmd_len = d->cmd_need = d->queued = d->armed = 0;
    d->state = IDLE;
    d->rec = NULL;
}

/* ---- device model ------------------------------------------------------------------------- */

static void send(Device *d, const void *bytes, int len)
{
    if (len > QUEUE_SIZE - d->queued)
        len = QUEUE_SIZE - d->queued;
    memcpy(d->queue + d->queued, bytes, len);
    d->queued += len;
    int slot = event_slot(d->event);
    if (len > 0 && slot >= 0)
        events[slot].signalled = 1;
}

static void send_text(Device *d, const char *text) { send(d, text, (int)strlen(text)); }

static void put_be32(uint8_t *p, uint32_t value)
{
    for (int i = 0; i < 4; i++)
        p[i] = (uint8_t)(value >> (24 - 8 * i));
}

/* Packets of the current phase: the main data, or the waveform after the 'W' header. */
static int packet_count(const Device *d)
{
    return d->waveform ? (d->rec->wave_len + WAVE_PACKET - 1) / WAVE_PACKET
                       : (d->rec->main_len + MAIN_PACKET - 1) / MAIN_PACKET;
}

static const uint8_t *current_packet(const Device *d, int *n)
{
    int size = d->waveform ? WAVE_PACKET : MAIN_PACKET, from = d->packet * size;
    int left = (d->waveform ? d->rec->wave_len : d->rec->main_len) - from;
    *n = left < size ? left : size;
    return (d->waveform ? d->rec->wave : d->rec->main) + from;
}

static void send_packet(Device *d)
{
    int n;
    const uint8_t *data = current_packet(d, &n);
    send(d, data, n);
    d->state = PACKET;
}

static void send_checksum(Device *d)
{
    int n;
    const uint8_t *data = current_packet(d, &n);
    unsigned sum = 0;
    for (int i = 0; i < n; i++)
        sum += data[i];
    if (++d->sums == d->bad_sum)
        sum++;
    uint8_t reply[2] = { (uint8_t)(sum >> 8), (uint8_t)sum };
    send(d, reply, 2);
    d->state = SUM;
    /* The host reads this checksum and then waits for the trailer without writing. */
    d->armed = !d->waveform && d->packet == packet_count(d) - 1;
}

/* After the main data: the waveform header, or EOT; after the waveform: EOT. */
static void send_trailer(Device *d)
{
    if (!d->waveform && d->rec->wave_len > 0) {
        uint8_t header[6] = { 'W', (uint8_t)d->rec->wave_mains };
        put_be32(header + 2, (uint32_t)d->rec->wave_len);
        send(d, header, 6);
        d->waveform = 1;
        d->state = START;
    } else {
        uint8_t eot = EOT;
        send(d, &eot, 1);
        d->state = IDLE;
    }
}

static void start_download(Device *d, int number, uint8_t mode)
{
    const char *bad = getenv("FTDISTUB_BADSUM");
    d->rec = NULL;
    for (int i = 0; i < d->count; i++)
        if (d->recs[i]->number == number)
            d->rec = d->recs[i];
    if (!d->rec || mode != 'P')
        return;                   /* unknown recording or simple download: no reply */
    uint8_t header[7] = { 'D', 'P', (uint8_t)d->rec->mains };
    put_be32(header + 3, (uint32_t)d->rec->main_len);
    send(d, header, 7);
    d->waveform = d->packet = d->sums = 0;
    d->bad_sum = bad ? atoi(bad) : 0;
    d->state = START;
}

static void send_directory(Device *d)
{
    send_text(d, "L");
    for (int i = 0; i < d->count; i++) {
        const Recording *r = d->recs[i];
        uint8_t e[14] = { (uint8_t)(r->number >> 8), (uint8_t)r->number };
        for (int j = 0; j < 6; j++)
            e[2 + j] = to_bcd(r->start[j]);
        e[8] = to_bcd(r->duration / 3600);
        e[9] = to_bcd(r->duration / 60 % 60);
        e[10] = to_bcd(r->duration % 60);
        e[11] = to_bcd(r->flag);
        send(d, e, 14);
    }
    send_text(d, "\xC3\xBF");     /* Chr(255) as UTF-8: the host reads it as a String */
}

static void run_command(Device *d)
{
    const uint8_t *c = d->cmd;
    const char *serial = serial_of(d);
    switch (c[0]) {
    case 'D':
        start_download(d, c[1] << 8 | c[2], c[4]);
        break;
    case 'T':
        memcpy(d->clock, c + 1, 6);
        log_line("clock %s 20%02d-%02d-%02d %02d:%02d:%02d", serial, bcd(c[1]), bcd(c[2]),
                 bcd(c[3]), bcd(c[4]), bcd(c[5]), bcd(c[6]));
        break;
    case 'B':
        d->body = c[1] << 8 | c[2];
        log_line("body %s %d", serial, d->body);
        break;
    case 'S':
        memcpy(d->sync, c + 1, 2);
        log_line("sync %s %02d:%02d", serial, bcd(c[1]), bcd(c[2]));
        break;
    }
}

static void receive(Device *d, uint8_t b)
{
    if (d->cmd_need) {            /* parameter bytes first: they may equal ACK or NAK */
        d->cmd[d->cmd_len++] = b;
        if (d->cmd_len == d->cmd_need) {
            d->cmd_need = 0;
            run_command(d);
        }
        return;
    }
    if (d->state != IDLE && b == NAK) {
        if (d->state != START) {
            log_line("resend %s", serial_of(d));
            send_packet(d);       /* resend the packet whose checksum did not match */
        }
        return;
    }
    if (d->state != IDLE && b == ACK) {
        if (d->state == PACKET) {
            send_checksum(d);     /* "send the checksum of that packet" */
            return;
        }
        d->packet = d->state == START ? 0 : d->packet + 1;   /* first, or next after a checksum */
        if (d->packet < packet_count(d))
            send_packet(d);
        else
            send_trailer(d);
        return;
    }
    switch (b) {
    case 'C': send_text(d, "C"); break;
    case 'M': send_text(d, "MSTANDIN-1"); break;
    case 'L': send_directory(d); break;
    case 'E':
        d->count = 0;
        log_line("erase %s", serial_of(d));
        send_text(d, "OK");
        break;
    case 'D': case 'T': case 'B': case 'S':
        d->state = IDLE;
        d->cmd[0] = b;
        d->cmd_len = 1;
        d->cmd_need = b == 'D' ? 5 : b == 'T' ? 7 : 3;
        break;
    }
}

/* The trailer goes out only once the host has read the last checksum (queue empty). */
static int queue_status(Device *d)
{
    if (d->armed && d->queued == 0) {
        d->armed = 0;
        send_trailer(d);
    }
    return d->queued;
}

/* ---- FTDI D2XX ---------------------------------------------------------------------------- */

API int32_t FT_ListDevices(void *arg1, void *arg2, int32_t flags)
{
    uint32_t index = (uint32_t)(uintptr_t)arg1;
    if ((uint32_t)flags == 0x80000000u) {
        *(int32_t *)arg1 = device_count;
        return FT_OK;
    }
    if (flags != 0x40000001 && flags != 0x40000002)
        return FT_INVALID_PARAMETER;
    if (index >= (uint32_t)device_count)
        return FT_DEVICE_NOT_FOUND;
    if (flags == 0x40000001)
        snprintf(arg2, 16, "%s", serial_of(&devices[index]));
    else
        snprintf(arg2, 64, "Stand-in Oximeter");
    return FT_OK;
}

API int32_t FT_Open(int32_t index, int32_t *handle)
{
    if (index < 0 || index >= device_count)
        return FT_DEVICE_NOT_FOUND;
    reset_protocol(&devices[index]);
    devices[index].event = 0;
    *handle = FT_BASE + index;
    return FT_OK;
}

API int32_t FT_Close(int32_t handle)
{
    Device *d = device_of(handle);
    if (!d)
        return FT_INVALID_HANDLE;
    reset_protocol(d);
    d->event = 0;
    return FT_OK;
}

API int32_t FT_ResetDevice(int32_t handle)
{
    Device *d = device_of(handle);
    if (!d)
        return FT_INVALID_HANDLE;
    reset_protocol(d);
    return FT_OK;
}

API int32_t FT_Purge(int32_t handle, int32_t mask)
{
    Device *d = device_of(handle);
    if (!d)
        return FT_INVALID_HANDLE;
    if (mask & 1)
        reset_protocol(d);
    return FT_OK;
}

/* Line settings: accepted and ignored. */
static int32_t known(int32_t handle) { return device_of(handle) ? FT_OK : FT_INVALID_HANDLE; }

API int32_t FT_SetBaudRate(int32_t handle, int32_t baud) { (void)baud; return known(handle); }
API int32_t FT_SetRts(int32_t handle) { return known(handle); }
API int32_t FT_SetDtr(int32_t handle) { return known(handle); }

API int32_t FT_SetDataCharacteristics(int32_t handle, uint8_t bits, uint8_t stop, uint8_t parity)
{
    (void)bits, (void)stop, (void)parity;
    return known(handle);
}

API int32_t FT_SetFlowControl(int32_t handle, int32_t flow, uint8_t xon, uint8_t xoff)
{
    (void)flow, (void)xon, (void)xoff;
    return known(handle);
}

API int32_t FT_Write(int32_t handle, const uint8_t *buffer, int32_t size, int32_t *written)
{
    Device *d = device_of(handle);
    if (!d)
        return FT_INVALID_HANDLE;
    d->armed = 0;                 /* a write before the trailer (a NAK) cancels it */
    for (int i = 0; i < size; i++)
        receive(d, buffer[i]);
    *written = size > 0 ? size : 0;
    return FT_OK;
}

API int32_t FT_Read(int32_t handle, uint8_t *buffer, int32_t size, int32_t *got)
{
    Device *d = device_of(handle);
    if (!d)
        return FT_INVALID_HANDLE;
    int n = size < d->queued ? (size > 0 ? size : 0) : d->queued;
    memcpy(buffer, d->queue, n);
    memmove(d->queue, d->queue + n, d->queued - n);
    d->queued -= n;
    *got = n;
    return FT_OK;
}

API int32_t FT_GetQueueStatus(int32_t handle, int32_t *rx)
{
    Device *d = device_of(handle);
    if (!d)
        return FT_INVALID_HANDLE;
    *rx = queue_status(d);
    return FT_OK;
}

API int32_t FT_GetStatus(int32_t handle, int32_t *rx, int32_t *tx, int32_t *event_status)
{
    Device *d = device_of(handle);
    if (!d)
        return FT_INVALID_HANDLE;
    *rx = queue_status(d);
    *tx = *event_status = 0;
    return FT_OK;
}

API int32_t FT_SetEventNotification(int32_t handle, int32_t mask, int32_t event)
{
    Device *d = device_of(handle);
    if (!d)
        return FT_INVALID_HANDLE;
    d->event = mask & 1 ? event : 0;
    return FT_OK;
}

/* ---- kernel32 / user32 -------------------------------------------------------------------- */

typedef struct { int64_t fields[7]; } NativeMessage;  /* passed by value, as AppOximetry declares it */

API int32_t Sleep(int32_t ms)
{
    sleep_ms(ms);
    return 0;
}

API intptr_t CreateEvent(void *attributes, int32_t manual, int32_t initial, const char *name)
{
    (void)attributes, (void)name;
    for (int i = 0; i < MAX_EVENTS; i++)
        if (!events[i].used) {
            events[i].used = 1;
            events[i].manual = manual != 0;
            events[i].signalled = initial != 0;
            return EVENT_BASE + i;
        }
    return 0;
}

/* Nothing else runs while the caller waits, so an unsignalled event just times out. */
API int32_t WaitForSingleObject(intptr_t handle, int32_t ms)
{
    int i = event_slot(handle);
    if (i < 0 || (!events[i].signalled && ms < 0))
        return -1;
    if (events[i].signalled) {
        events[i].signalled = events[i].manual;
        return 0;
    }
    sleep_ms(ms);
    return WAIT_TIMEOUT;
}

API int32_t ResetEvent(intptr_t handle)
{
    int i = event_slot(handle);
    if (i < 0)
        return 0;
    events[i].signalled = 0;
    return 1;
}

API int32_t CloseHandle(intptr_t handle)
{
    int i = event_slot(handle);
    if (i < 0)
        return 0;
    events[i].used = events[i].signalled = 0;
    return 1;
}

API int64_t PeekMessageA(NativeMessage m, int64_t window, int64_t min, int64_t max, int64_t remove)
{
    (void)m, (void)window, (void)min, (void)max, (void)remove;
    return 0;
}

API int64_t TranslateMessage(NativeMessage m) { (void)m; return 0; }
API int64_t DispatchMessageA(NativeMessage m) { (void)m; return 0; }

/* SolroTia's second start asks the running copy's window to minimise (2) and restore (9); there
 * is no window manager behind this stand-in, so the call only succeeds. */
API int32_t ShowWindowAsync(intptr_t window, int32_t command)
{
    (void)window;
    (void)command;
    return 1;
}
