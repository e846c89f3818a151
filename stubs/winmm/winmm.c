/*
 * Stand-in for winmm.dll's MIDI functions, for running the programs off Windows.
 * Mono resolves DllImport "winmm.dll" to libwinmm.so beside the program. It holds
 * only the entry points that 002_TelveFenNETMidi/src/MIDIModule.vb declares.
 *
 * Environment variables:
 *   WINMM_STUB_IN_PORTS   names of the MIDI in ports, separated by ';' or ','
 *                         (default "Stub MIDI In 1;Stub MIDI In 2")
 *   WINMM_STUB_OUT_PORTS  names of the MIDI out ports, same form
 *                         (default "Stub MIDI Out 1;Stub MIDI Out 2")
 *   WINMM_STUB_DIR        folder of the port files (default /tmp/winmm-stub,
 *                         made when a port is opened)
 * Names are cut to 31 characters (the 32-char name field of the caps structures).
 *
 * Files: the port name with every character other than A-Z a-z 0-9 . - _ turned
 * into '_', plus ".out" for an out port and ".in" for an in port, e.g.
 * "Stub_MIDI_Out_1.out" and "Stub_MIDI_In_1.in".
 *   out port: every midiOutShortMsg appends one line of upper-case hex bytes, as
 *     many as the status implies: "90 3C 64" (0x80-0xBF, 0xE0-0xEF: 3 bytes;
 *     0xC0-0xDF: 2 bytes; 0xF1, 0xF3: 2; 0xF2: 3; other 0xF0-0xFF: 1).
 *   in port: from midiInOpen on, a thread polls the file every 10 ms; each new
 *     complete line of 1 to 3 hex bytes appended to it ("80 3C 00") goes to the
 *     callback as MIM_DATA with param1 = byte0 | byte1<<8 | byte2<<16 and
 *     param2 = milliseconds since midiInStart. Content present at open time is
 *     skipped; lines read while the port is stopped are dropped; if the file
 *     gets shorter, reading goes on from its new end. Only MIM_DATA is sent
 *     (no MIM_OPEN/MIM_CLOSE). Other out status values (< 0x80) write 3 bytes.
 */
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <time.h>
#include <unistd.h>

#define MMSYSERR_NOERROR 0
#define MMSYSERR_ERROR 1
#define MMSYSERR_BADDEVICEID 2
#define MMSYSERR_INVALHANDLE 5
#define MMSYSERR_NOMEM 7
#define MMSYSERR_BADERRNUM 9
#define MMSYSERR_INVALPARAM 11
#define CALLBACK_FUNCTION 0x30000
#define MIM_DATA 0x3C3
#define MAXPORTS 16
#define MAXNAME 32
#define MAXHANDLES 64

/* ANSI layouts: Mono marshals CharSet.Auto as 1-byte chars off Windows. */
typedef struct {
    uint16_t wMid, wPid;
    uint32_t vDriverVersion;
    char szPname[MAXNAME];
    uint32_t dwSupport;
} MIDIINCAPSA;

typedef struct {
    uint16_t wMid, wPid;
    uint32_t vDriverVersion;
    char szPname[MAXNAME];
    uint16_t wTechnology, wVoices, wNotes, wChannelMask;
    uint32_t dwSupport;
} MIDIOUTCAPSA;

typedef void (*midi_callback)(int32_t handle, int32_t msg, int32_t instance, int32_t param1, int32_t param2);

typedef struct {
    int used, in, port;
    /* in ports only */
    midi_callback callback;
    int32_t instance;
    volatile int started, quit;
    struct timespec start_time;
    off_t offset;
    pthread_t thread;
} slot_t;

static char in_names[MAXPORTS][MAXNAME], out_names[MAXPORTS][MAXNAME];
static int in_count, out_count;
static pthread_once_t once = PTHREAD_ONCE_INIT;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static slot_t slots[MAXHANDLES]; /* handle = index + 1 */

static int parse_names(const char *env, const char *def, char names[][MAXNAME])
{
    const char *s = getenv(env);
    int n = 0;
    if (!s || !*s) s = def;
    while (*s && n < MAXPORTS) {
        size_t len = strcspn(s, ";,");
        const char *b = s, *e = s + len;
        while (b < e && *b == ' ') b++;
        while (e > b && e[-1] == ' ') e--;
        if (e > b) {
            size_t k = (size_t)(e - b) < MAXNAME - 1 ? (size_t)(e - b) : MAXNAME - 1;
            memcpy(names[n], b, k);
            names[n++][k] = 0;
        }
        s += len;
        if (*s) s++;
    }
    return n;
}

static void init(void)
{
    in_count = parse_names("WINMM_STUB_IN_PORTS", "Stub MIDI In 1;Stub MIDI In 2", in_names);
    out_count = parse_names("WINMM_STUB_OUT_PORTS", "Stub MIDI Out 1;Stub MIDI Out 2", out_names);
}

static void port_file(const char *name, const char *ext, char *path, size_t size)
{
    const char *dir = getenv("WINMM_STUB_DIR");
    char clean[MAXNAME];
    size_t i;
    if (!dir || !*dir) dir = "/tmp/winmm-stub";
    mkdir(dir, 0777);
    for (i = 0; name[i]; i++) {
        char c = name[i];
        int ok = (c >= 'A' && c <= 'Z') || (c >= 'a' && c <= 'z') || (c >= '0' && c <= '9') || c == '.' || c == '-' || c == '_';
        clean[i] = ok ? c : '_';
    }
    clean[i] = 0;
    snprintf(path, size, "%s/%s%s", dir, clean, ext);
}

static int new_slot(int in, int port)
{
    int i;
    pthread_mutex_lock(&lock);
    for (i = 0; i < MAXHANDLES; i++) {
        if (!slots[i].used) {
            memset(&slots[i], 0, sizeof slots[i]);
            slots[i].used = 1;
            slots[i].in = in;
            slots[i].port = port;
            break;
        }
    }
    pthread_mutex_unlock(&lock);
    return i < MAXHANDLES ? i + 1 : 0;
}

static slot_t *get_slot(int32_t handle, int in)
{
    if (handle < 1 || handle > MAXHANDLES) return NULL;
    if (!slots[handle - 1].used || slots[handle - 1].in != in) return NULL;
    return &slots[handle - 1];
}

static long ms_since(const struct timespec *t0)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return (t.tv_sec - t0->tv_sec) * 1000L + (t.tv_nsec - t0->tv_nsec) / 1000000L;
}

/* Parses one line of up to 3 hex bytes; returns the packed message or -1. */
static int32_t parse_line(char *line)
{
    int32_t msg = 0;
    int n = 0;
    char *tok, *save, *end;
    for (tok = strtok_r(line, " \t\r", &save); tok; tok = strtok_r(NULL, " \t\r", &save)) {
        unsigned long b = strtoul(tok, &end, 16);
        if (*end || b > 0xFF || n == 3) return -1;
        msg |= (int32_t)b << (8 * n++);
    }
    return n ? msg : -1;
}

static void *in_thread(void *arg)
{
    slot_t *s = arg;
    int32_t handle = (int32_t)(s - slots) + 1;
    char path[1024], buf[4096];
    struct stat st;
    off_t offset = s->offset;
    size_t have = 0;
    FILE *f;

    port_file(in_names[s->port], ".in", path, sizeof path);
    while (!s->quit) {
        struct timespec pause = {0, 10 * 1000000L};
        if (stat(path, &st) == 0 && st.st_size < offset) offset = st.st_size, have = 0;
        if ((f = fopen(path, "r")) != NULL) {
            size_t got;
            fseeko(f, offset, SEEK_SET);
            while ((got = fread(buf + have, 1, sizeof buf - 1 - have, f)) > 0) {
                char *line = buf, *nl;
                offset += got;
                have += got;
                buf[have] = 0;
                while ((nl = strchr(line, '\n')) != NULL) {
                    int32_t msg;
                    *nl = 0;
                    msg = parse_line(line);
                    if (msg >= 0 && s->started)
                        s->callback(handle, MIM_DATA, s->instance, msg, (int32_t)ms_since(&s->start_time));
                    line = nl + 1;
                }
                have -= (size_t)(line - buf);
                memmove(buf, line, have);
                if (have == sizeof buf - 1) have = 0; /* a line too long to be MIDI */
            }
            fclose(f);
        }
        nanosleep(&pause, NULL);
    }
    return NULL;
}

static int error_text(int32_t code, char *text, int32_t length)
{
    const char *t;
    int result = MMSYSERR_NOERROR;
    switch (code) {
    case MMSYSERR_NOERROR: t = "No error."; break;
    case MMSYSERR_ERROR: t = "Unspecified error."; break;
    case MMSYSERR_BADDEVICEID: t = "Bad MIDI device ID."; break;
    case MMSYSERR_INVALHANDLE: t = "Invalid MIDI handle."; break;
    case MMSYSERR_NOMEM: t = "No handle left."; break;
    case MMSYSERR_INVALPARAM: t = "Invalid parameter."; break;
    default: t = "Unknown MIDI error."; result = MMSYSERR_BADERRNUM; break;
    }
    if (!text || length < 1) return MMSYSERR_INVALPARAM;
    snprintf(text, (size_t)length, "%s", t);
    return result;
}

int32_t midiInGetNumDevs(void)
{
    pthread_once(&once, init);
    return in_count;
}

int32_t midiOutGetNumDevs(void)
{
    pthread_once(&once, init);
    return out_count;
}

int32_t midiInGetDevCaps(int32_t id, MIDIINCAPSA *caps, int32_t size)
{
    MIDIINCAPSA c;
    pthread_once(&once, init);
    if (id < 0 || id >= in_count) return MMSYSERR_BADDEVICEID;
    if (!caps || size < 0) return MMSYSERR_INVALPARAM;
    memset(&c, 0, sizeof c);
    c.vDriverVersion = 0x0100;
    strcpy(c.szPname, in_names[id]);
    memcpy(caps, &c, (size_t)size < sizeof c ? (size_t)size : sizeof c);
    return MMSYSERR_NOERROR;
}

int32_t midiOutGetDevCaps(int32_t id, MIDIOUTCAPSA *caps, int32_t size)
{
    MIDIOUTCAPSA c;
    pthread_once(&once, init);
    if (id < 0 || id >= out_count) return MMSYSERR_BADDEVICEID;
    if (!caps || size < 0) return MMSYSERR_INVALPARAM;
    memset(&c, 0, sizeof c);
    c.vDriverVersion = 0x0100;
    strcpy(c.szPname, out_names[id]);
    c.wTechnology = 1; /* MOD_MIDIPORT */
    c.wChannelMask = 0xFFFF;
    memcpy(caps, &c, (size_t)size < sizeof c ? (size_t)size : sizeof c);
    return MMSYSERR_NOERROR;
}

int32_t midiInOpen(int32_t *handle, int32_t id, midi_callback callback, int32_t instance, int32_t flags)
{
    int h;
    slot_t *s;
    char path[1024];
    struct stat st;
    pthread_once(&once, init);
    if (id < 0 || id >= in_count) return MMSYSERR_BADDEVICEID;
    if (!handle) return MMSYSERR_INVALPARAM;
    if ((h = new_slot(1, id)) == 0) return MMSYSERR_NOMEM;
    s = &slots[h - 1];
    s->callback = (flags & CALLBACK_FUNCTION) == CALLBACK_FUNCTION ? callback : NULL;
    s->instance = instance;
    port_file(in_names[id], ".in", path, sizeof path);
    if (stat(path, &st) == 0) s->offset = st.st_size;
    if (s->callback && pthread_create(&s->thread, NULL, in_thread, s) != 0) {
        s->used = 0;
        return MMSYSERR_NOMEM;
    }
    *handle = h;
    return MMSYSERR_NOERROR;
}

int32_t midiInStart(int32_t handle)
{
    slot_t *s = get_slot(handle, 1);
    if (!s) return MMSYSERR_INVALHANDLE;
    clock_gettime(CLOCK_MONOTONIC, &s->start_time);
    s->started = 1;
    return MMSYSERR_NOERROR;
}

int32_t midiInStop(int32_t handle)
{
    slot_t *s = get_slot(handle, 1);
    if (!s) return MMSYSERR_INVALHANDLE;
    s->started = 0;
    return MMSYSERR_NOERROR;
}

int32_t midiInClose(int32_t handle)
{
    slot_t *s = get_slot(handle, 1);
    if (!s) return MMSYSERR_INVALHANDLE;
    s->started = 0;
    s->quit = 1;
    if (s->callback) pthread_join(s->thread, NULL);
    s->used = 0;
    return MMSYSERR_NOERROR;
}

int32_t midiOutOpen(int32_t *handle, int32_t id, int32_t callback, int32_t instance, int32_t flags)
{
    int h;
    (void)callback; (void)instance; (void)flags;
    pthread_once(&once, init);
    if (id < 0 || id >= out_count) return MMSYSERR_BADDEVICEID;
    if (!handle) return MMSYSERR_INVALPARAM;
    if ((h = new_slot(0, id)) == 0) return MMSYSERR_NOMEM;
    *handle = h;
    return MMSYSERR_NOERROR;
}

int32_t midiOutClose(int32_t handle)
{
    slot_t *s = get_slot(handle, 0);
    if (!s) return MMSYSERR_INVALHANDLE;
    s->used = 0;
    return MMSYSERR_NOERROR;
}

int32_t midiOutShortMsg(int32_t handle, int32_t msg)
{
    slot_t *s = get_slot(handle, 0);
    unsigned status = (unsigned)msg & 0xFF;
    int n = 3, i;
    char path[1024], line[16], *p = line;
    FILE *f;
    if (!s) return MMSYSERR_INVALHANDLE;
    if (status >= 0xC0 && status <= 0xDF) n = 2;
    else if (status >= 0xF0) n = (status == 0xF1 || status == 0xF3) ? 2 : status == 0xF2 ? 3 : 1;
    for (i = 0; i < n; i++)
        p += sprintf(p, i ? " %02X" : "%02X", ((unsigned)msg >> (8 * i)) & 0xFF);
    port_file(out_names[s->port], ".out", path, sizeof path);
    if ((f = fopen(path, "a")) == NULL) return MMSYSERR_ERROR;
    fprintf(f, "%s\n", line);
    fclose(f);
    return MMSYSERR_NOERROR;
}

int32_t midiInGetErrorText(int32_t code, char *text, int32_t length)
{
    return error_text(code, text, length);
}

int32_t midiOutGetErrorText(int32_t code, char *text, int32_t length)
{
    return error_text(code, text, length);
}
