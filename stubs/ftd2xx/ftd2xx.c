/*
 * Stand-in for FTD2XX.dll, the FTDI D2XX driver, with one KDJ500 attached (Mono maps the
 * DllImport "FTD2XX.dll" of 005_DrareBex/src/FTD2XX/FTD2XX.vb to this libFTD2XX.so).
 * Only the entry points that FTD2XX.vb calls are here, with the argument types it declares.
 *
 * The device lives in the folder $FTD2XX_STUB_DIR (default /tmp/ftd2xx):
 *   out        every buffer the host writes (FT_Write) is appended as one line of hex bytes,
 *              e.g. "45 00 00 00 00 00 00 9A" (8-byte frames).
 *   in         lines of hex bytes appended here while the device is open are delivered to
 *              FT_Read, one line as one frame. A line of 7 bytes gets byte 7 added, the CRC-8
 *              KDJ500.vb checks (reflected, init FF, polynomial 8C, bytes 0 to 6); a line of 8
 *              bytes is delivered as written. Blank lines and lines starting with # are skipped.
 *   unplugged  while this file exists the device is unplugged: not listed, not opened, and
 *              FT_GetQueueStatus/FT_Read/FT_Write on an open handle fail with FT_IO_ERROR.
 * $FTD2XX_STUB_SERIAL is the serial number (default KDJ00001), $FTD2XX_STUB_DESCRIPTION the
 * description (default "KDJ500").
 */
#include <ctype.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

#define FT_OK 0
#define FT_INVALID_HANDLE 1
#define FT_DEVICE_NOT_FOUND 2
#define FT_IO_ERROR 4
#define FT_INVALID_PARAMETER 6

#define LIST_NUMBER_ONLY 0x80000000u
#define LIST_BY_INDEX 0x40000000u
#define OPEN_BY_SERIAL_NUMBER 1u
#define OPEN_BY_DESCRIPTION 2u

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static int is_open;
static long in_offset;                 /* bytes of "in" already taken */
static unsigned char rx[65536];        /* bytes waiting for FT_Read */
static size_t rx_len;
static unsigned read_timeout;          /* ms, from FT_SetTimeouts */
static int dev_handle;                 /* its address is the handle */

static const char *env_or(const char *name, const char *def)
{
    const char *v = getenv(name);
    return (v && *v) ? v : def;
}

static void path_of(char *buf, size_t n, const char *file)
{
    snprintf(buf, n, "%s/%s", env_or("FTD2XX_STUB_DIR", "/tmp/ftd2xx"), file);
}

static int unplugged(void)
{
    char p[4096];
    struct stat st;
    path_of(p, sizeof p, "unplugged");
    return stat(p, &st) == 0;
}

static long in_size(void)
{
    char p[4096];
    struct stat st;
    path_of(p, sizeof p, "in");
    return stat(p, &st) == 0 ? (long)st.st_size : 0;
}

static unsigned char crc8(const unsigned char *msg)
{
    unsigned char crc = 0xFF;
    for (int i = 0; i < 7; i++)
        for (int b = 0; b < 8; b++) {
            int bit = ((msg[i] >> b) & 1) ^ (crc & 1);
            crc >>= 1;
            if (bit)
                crc ^= 0x8C;
        }
    return crc;
}

static void queue_line(const char *line)
{
    unsigned char frame[256];
    size_t n = 0;
    const char *s = line;
    while (*s && n < sizeof frame) {
        while (*s && (isspace((unsigned char)*s) || *s == ','))
            s++;
        if (!*s || *s == '#')
            break;
        char *end;
        unsigned long v = strtoul(s, &end, 16);
        if (end == s)
            break;
        frame[n++] = (unsigned char)v;
        s = end;
    }
    if (n == 7)
        frame[n++] = crc8(frame);
    if (n > 0 && rx_len + n <= sizeof rx) {
        memcpy(rx + rx_len, frame, n);
        rx_len += n;
    }
}

/* Moves every complete line appended to "in" since the last call into rx. */
static void poll_input(void)
{
    char p[4096];
    path_of(p, sizeof p, "in");
    FILE *f = fopen(p, "r");
    if (!f)
        return;
    fseek(f, 0, SEEK_END);
    long size = ftell(f);
    if (size < in_offset)
        in_offset = 0;
    fseek(f, in_offset, SEEK_SET);
    char line[1024];
    while (fgets(line, sizeof line, f)) {
        size_t l = strlen(line);
        if (l == 0 || line[l - 1] != '\n')
            break;                      /* not finished yet: read again next time */
        in_offset += (long)l;
        queue_line(line);
    }
    fclose(f);
}

static int check(void *handle)
{
    if (handle != &dev_handle || !is_open)
        return FT_INVALID_HANDLE;
    if (unplugged())
        return FT_IO_ERROR;
    return FT_OK;
}

/* LIST_NUMBER_ONLY: arg1 is int*; LIST_BY_INDEX: arg1 is the index, arg2 a char buffer. */
int FT_ListDevices(void *arg1, void *arg2, uint32_t flags)
{
    int count = unplugged() ? 0 : 1;
    if (flags & LIST_NUMBER_ONLY) {
        *(int *)arg1 = count;
        return FT_OK;
    }
    if (flags & LIST_BY_INDEX) {
        uint32_t index = (uint32_t)(uintptr_t)arg1;
        if (index >= (uint32_t)count)
            return FT_DEVICE_NOT_FOUND;
        const char *v = (flags & OPEN_BY_DESCRIPTION) ? env_or("FTD2XX_STUB_DESCRIPTION", "KDJ500")
                                                        : env_or("FTD2XX_STUB_SERIAL", "KDJ00001");
        strcpy((char *)arg2, v);
        return FT_OK;
    }
    return FT_INVALID_PARAMETER;
}

int FT_OpenEx(const char *arg, uint32_t flags, void **handle)
{
    const char *want = (flags & OPEN_BY_DESCRIPTION) ? env_or("FTD2XX_STUB_DESCRIPTION", "KDJ500")
                                                     : env_or("FTD2XX_STUB_SERIAL", "KDJ00001");
    if (unplugged() || !arg || strcmp(arg, want) != 0)
        return FT_DEVICE_NOT_FOUND;
    pthread_mutex_lock(&lock);
    is_open = 1;
    rx_len = 0;
    in_offset = in_size();             /* input written while closed is not delivered */
    pthread_mutex_unlock(&lock);
    *handle = &dev_handle;
    return FT_OK;
}

int FT_Close(void *handle)
{
    if (handle != &dev_handle || !is_open)
        return FT_INVALID_HANDLE;
    is_open = 0;
    return FT_OK;
}

int FT_GetDeviceInfo(void *handle, int32_t *type, int32_t *id, char *serial, char *description, void *dummy)
{
    int r = check(handle);
    if (r != FT_OK)
        return r;
    *type = 5;                         /* FT_DEVICE_232R */
    *id = (0x0403 << 16) | 0xDB18;     /* KDJ_Vid, KDJ_Pid of FTD2XX.vb */
    strcpy(serial, env_or("FTD2XX_STUB_SERIAL", "KDJ00001"));
    strcpy(description, env_or("FTD2XX_STUB_DESCRIPTION", "KDJ500"));
    return FT_OK;
}

int FT_ResetDevice(void *handle) { return check(handle); }
int FT_SetBaudRate(void *handle, int baud) { return baud > 0 ? check(handle) : FT_INVALID_PARAMETER; }
int FT_SetDataCharacteristics(void *handle, unsigned char bits, unsigned char stop, unsigned char parity) { return check(handle); }
int FT_SetFlowControl(void *handle, int flow, unsigned char xon, unsigned char xoff) { return check(handle); }
int FT_SetDtr(void *handle) { return check(handle); }
int FT_SetRts(void *handle) { return check(handle); }

int FT_SetTimeouts(void *handle, int rd, int wr)
{
    int r = check(handle);
    if (r == FT_OK)
        read_timeout = rd < 0 ? 0 : (unsigned)rd;
    return r;
}

int FT_Purge(void *handle, int mask)
{
    int r = check(handle);
    if (r == FT_OK && (mask & 1)) {
        pthread_mutex_lock(&lock);
        poll_input();
        rx_len = 0;
        pthread_mutex_unlock(&lock);
    }
    return r;
}

/* The caller passes a 16-bit counter (ByRef UInt16). */
int FT_GetQueueStatus(void *handle, uint16_t *amount)
{
    int r = check(handle);
    if (r != FT_OK)
        return r;
    pthread_mutex_lock(&lock);
    poll_input();
    *amount = rx_len > 0xFFFF ? 0xFFFF : (uint16_t)rx_len;
    pthread_mutex_unlock(&lock);
    return FT_OK;
}

int FT_Read(void *handle, unsigned char *buf, int size, int *returned)
{
    *returned = 0;
    int r = check(handle);
    if (r != FT_OK)
        return r;
    pthread_mutex_lock(&lock);
    poll_input();
    for (unsigned waited = 0; rx_len < (size_t)size && waited < read_timeout; waited++) {
        pthread_mutex_unlock(&lock);   /* like the driver: wait up to the read timeout */
        usleep(1000);
        pthread_mutex_lock(&lock);
        poll_input();
    }
    size_t n = (size_t)size < rx_len ? (size_t)size : rx_len;
    memcpy(buf, rx, n);
    memmove(rx, rx + n, rx_len - n);
    rx_len -= n;
    pthread_mutex_unlock(&lock);
    *returned = (int)n;
    return FT_OK;
}

int FT_Write(void *handle, const unsigned char *buf, int size, int *written)
{
    *written = 0;
    int r = check(handle);
    if (r != FT_OK)
        return r;
    char p[4096];
    path_of(p, sizeof p, "out");
    FILE *f = fopen(p, "a");
    if (!f)
        return FT_IO_ERROR;
    for (int i = 0; i < size; i++)
        fprintf(f, i ? " %02X" : "%02X", buf[i]);
    fputc('\n', f);
    fclose(f);
    *written = size;
    return FT_OK;
}
