/*
 * Stand-in for the Windows HID stack (hid.dll's HidD_* and HidP_* functions, and
 * kernel32's CreateFile/CloseHandle on a HID device path), for running 003_HIDEasy off
 * Windows. HIDEasy.dll.config maps "hid.dll" and those two kernel32 entries to
 * libhid.so beside the program. It holds only the entry points that HIDEasy calls
 * (003_HIDEasy/src/NativeMethods.vb); setupapi.dll is not called (no enumeration).
 *
 * One fake device, without report IDs (every report starts with the ID byte 00):
 *   collection 0  Application, Generic Desktop / Game Pad
 *   collection 1  Logical, LED / Usage Multi Mode Indicator (inside collection 0)
 *   input   report, 3 bytes: 00, byte 1 bits 0-3 = Buttons 1-4 (Button page,
 *           data indices 0-3), byte 2 = X (Generic Desktop 0x30, 8 bits, 0..255,
 *           data index 4)
 *   output  report, 2 bytes: 00, byte 1 bits 0-2 = LEDs Play, Pause, Record (LED page
 *           0x36-0x38, data indices 0-2, in collection 1)
 *   feature report, 2 bytes: 00, byte 1 bit 0 = LED Power (LED page 0x06, data index 0)
 *   attributes VendorID 0x1209, ProductID 0x0001, version 0x0100; strings (language
 *   0x0409): manufacturer "TelveFenNET stand-in" (index 1), product "HID Stub Pad"
 *   (index 2), serial number "STUB-0001" (index 3).
 *
 * Environment variables, read at each CreateFile:
 *   HID_STUB_PATH  the device path CreateFile opens (default "\\?\hid#stub", compared
 *                  without case); any other path fails as not found.
 *   HID_STUB_DIR   folder of the report files (default /tmp/hid-stub, made when a
 *                  report is written).
 * Files in HID_STUB_DIR, one report per line as hex bytes separated by spaces:
 *   input.hex    read by HidD_GetInputReport: each call of an open handle returns the
 *                next complete line from the start of the file ("00 05 80" = buttons 1
 *                and 3 down, X = 128); with no new line the call fails (the library
 *                polls again). A line that is not one whole input report (3 bytes
 *                starting 00) is skipped with a note on stderr. If the file gets
 *                shorter, reading starts again from its beginning.
 *   output.hex   HidD_SetOutputReport appends each output report ("00 04" = Record on).
 *   feature.hex  HidD_SetFeature appends each feature report ("00 01" = Power on).
 */
#include <ctype.h>
#include <errno.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <sys/types.h>

typedef int BOOL;
#define TRUE 1
#define FALSE 0

/* NTSTATUS values of the HidP_ functions */
#define HIDP_STATUS_SUCCESS 0x00110000
#define HIDP_STATUS_INVALID_PREPARSED_DATA ((int32_t)0xC0110001)
#define HIDP_STATUS_INVALID_REPORT_TYPE ((int32_t)0xC0110002)
#define HIDP_STATUS_INVALID_REPORT_LENGTH ((int32_t)0xC0110003)
#define HIDP_STATUS_USAGE_NOT_FOUND ((int32_t)0xC0110004)
#define HIDP_STATUS_VALUE_OUT_OF_RANGE ((int32_t)0xC0110005)
#define HIDP_STATUS_BUFFER_TOO_SMALL ((int32_t)0xC0110007)
#define HIDP_STATUS_INCOMPATIBLE_REPORT_ID ((int32_t)0xC011000A)
#define HIDP_STATUS_DATA_INDEX_NOT_FOUND ((int32_t)0xC011000D)
#define HIDP_STATUS_REPORT_DOES_NOT_EXIST ((int32_t)0xC0110010)

#define OPEN_EXISTING 3
#define INVALID_HANDLE_VALUE ((intptr_t)-1)

enum { HidP_Input = 0, HidP_Output = 1, HidP_Feature = 2 };

/* ---- Windows structures, laid out as HIDEasy's HIDClass.vb marshals them ---- */
typedef struct {
    uint32_t Size;
    uint16_t VendorID, ProductID, VersionNumber;
} HIDD_ATTRIBUTES;

typedef struct {
    uint16_t Usage, UsagePage;
    uint16_t InputReportByteLength, OutputReportByteLength, FeatureReportByteLength;
    uint16_t Reserved[17];
    uint16_t NumberLinkCollectionNodes;
    uint16_t NumberInputButtonCaps, NumberInputValueCaps, NumberInputDataIndices;
    uint16_t NumberOutputButtonCaps, NumberOutputValueCaps, NumberOutputDataIndices;
    uint16_t NumberFeatureButtonCaps, NumberFeatureValueCaps, NumberFeatureDataIndices;
} HIDP_CAPS;

typedef struct {
    uint16_t LinkUsage, LinkUsagePage, Parent, NumberOfChildren, NextSibling, FirstChild;
    uint32_t CollectionType : 8, IsAlias : 1, Reserved : 23;
    void *UserContext;
} HIDP_LINK_COLLECTION_NODE;

typedef union {
    struct {
        uint16_t UsageMin, UsageMax, StringMin, StringMax;
        uint16_t DesignatorMin, DesignatorMax, DataIndexMin, DataIndexMax;
    } Range;
    struct {
        uint16_t Usage, Reserved1, StringIndex, Reserved2;
        uint16_t DesignatorIndex, Reserved3, DataIndex, Reserved4;
    } NotRange;
} HIDP_CAPS_UNION;

typedef struct {
    uint16_t UsagePage;
    uint8_t ReportID, IsAlias;
    uint16_t BitField, LinkCollection, LinkUsage, LinkUsagePage;
    uint8_t IsRange, IsStringRange, IsDesignatorRange, IsAbsolute;
    uint16_t ReportCount, Reserved2;
    uint32_t Reserved[9];
    HIDP_CAPS_UNION u;
} HIDP_BUTTON_CAPS;

typedef struct {
    uint16_t UsagePage;
    uint8_t ReportID, IsAlias;
    uint16_t BitField, LinkCollection, LinkUsage, LinkUsagePage;
    uint8_t IsRange, IsStringRange, IsDesignatorRange, IsAbsolute;
    uint8_t HasNull, Reserved;
    uint16_t BitSize, ReportCount, Reserved2[5];
    uint32_t UnitsExp, Units;
    int32_t LogicalMin, LogicalMax, PhysicalMin, PhysicalMax;
    HIDP_CAPS_UNION u;
} HIDP_VALUE_CAPS;

typedef struct {
    uint16_t DataIndex, Reserved;
    union { uint32_t RawValue; uint8_t On; } v;
} HIDP_DATA;

typedef struct {
    uint8_t Token, Reserved[3];
    uint32_t BitField;
} HIDP_UNKNOWN_TOKEN;

typedef struct {
    uint8_t NumGlobalUnknowns, Reserved[3];
    HIDP_UNKNOWN_TOKEN *GlobalUnknowns;
    uint32_t Data[1];
} HIDP_EXTENDED_ATTRIBUTES;

_Static_assert(sizeof(HIDP_CAPS) == 64, "HIDP_CAPS");
_Static_assert(sizeof(HIDP_BUTTON_CAPS) == 72, "HIDP_BUTTON_CAPS");
_Static_assert(sizeof(HIDP_VALUE_CAPS) == 72, "HIDP_VALUE_CAPS");
_Static_assert(sizeof(HIDP_DATA) == 8, "HIDP_DATA");

/* ---- the fake device ---- */
typedef struct {
    int type, is_button;
    uint16_t usage_page, usage_min, usage_max; /* a button field has one bit per usage */
    uint16_t data_index_min, link_collection;
    uint16_t bit_offset, bit_size;             /* bits counted from byte 1 (after the ID) */
    int32_t logical_min, logical_max;
} field_t;

static const field_t fields[] = {
    { HidP_Input,   1, 0x09, 0x01, 0x04, 0, 0, 0, 1, 0, 1 },   /* Buttons 1-4 */
    { HidP_Input,   0, 0x01, 0x30, 0x30, 4, 0, 8, 8, 0, 255 }, /* X */
    { HidP_Output,  1, 0x08, 0x36, 0x38, 0, 1, 0, 1, 0, 1 },   /* LEDs Play, Pause, Record */
    { HidP_Feature, 1, 0x08, 0x06, 0x06, 0, 0, 0, 1, 0, 1 },   /* LED Power */
};
#define NFIELDS (sizeof fields / sizeof fields[0])

static const HIDP_LINK_COLLECTION_NODE nodes[] = {
    { 0x05, 0x01, 0, 1, 0, 1, 1, 0, 0, NULL }, /* Application, Generic Desktop / Game Pad */
    { 0x3C, 0x08, 0, 0, 0, 0, 2, 0, 0, NULL }, /* Logical, LED / Usage Multi Mode Indicator */
};
#define NNODES (sizeof nodes / sizeof nodes[0])

static const uint16_t report_length[3] = { 3, 2, 2 };
static const char *const dev_strings[4] = { NULL, "TelveFenNET stand-in", "HID Stub Pad", "STUB-0001" };

#define PREPARSED_MAGIC 0x53444948u /* "HIDS" */
typedef struct { uint32_t magic; } preparsed_t;

#define MAX_HANDLES 16
typedef struct {
    int in_use;
    char dir[4096];
    long input_offset;
} handle_t;
static handle_t handles[MAX_HANDLES];
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

static handle_t *find_handle(intptr_t h)
{
    for (int i = 0; i < MAX_HANDLES; i++)
        if ((intptr_t)&handles[i] == h && handles[i].in_use)
            return &handles[i];
    return NULL;
}

static int preparsed_ok(const void *pp)
{
    return pp != NULL && ((const preparsed_t *)pp)->magic == PREPARSED_MAGIC;
}

static unsigned field_count(const field_t *f)
{
    return f->is_button ? (unsigned)(f->usage_max - f->usage_min + 1) : 1;
}

static const field_t *find_data_index(int type, unsigned index, unsigned *sub)
{
    for (size_t i = 0; i < NFIELDS; i++) {
        const field_t *f = &fields[i];
        if (f->type == type && index >= f->data_index_min && index < f->data_index_min + field_count(f)) {
            *sub = index - f->data_index_min;
            return f;
        }
    }
    return NULL;
}

static uint32_t get_bits(const uint8_t *report, unsigned offset, unsigned size)
{
    uint32_t v = 0;
    for (unsigned b = 0; b < size; b++) {
        unsigned bit = offset + b;
        if (report[1 + bit / 8] & (1u << (bit % 8)))
            v |= 1u << b;
    }
    return v;
}

static void set_bits(uint8_t *report, unsigned offset, unsigned size, uint32_t v)
{
    for (unsigned b = 0; b < size; b++) {
        unsigned bit = offset + b;
        if (v & (1u << b))
            report[1 + bit / 8] |= (uint8_t)(1u << (bit % 8));
        else
            report[1 + bit / 8] &= (uint8_t)~(1u << (bit % 8));
    }
}

/* ---- kernel32 ---- */

/* lpFileName arrives as UTF-8 (CharSet.Auto under Mono); share mode is a 16-bit value in
 * the caller's declaration. */
intptr_t CreateFile(const char *lpFileName, uint32_t dwDesiredAccess, uint16_t dwShareMode,
                    void *lpSecurityAttributes, uint32_t dwCreationDisposition,
                    uint32_t dwFlagsAndAttributes, int32_t hTemplateFile)
{
    (void)dwDesiredAccess; (void)dwShareMode; (void)lpSecurityAttributes;
    (void)dwFlagsAndAttributes; (void)hTemplateFile;
    const char *path = getenv("HID_STUB_PATH");
    const char *dir = getenv("HID_STUB_DIR");
    if (path == NULL || *path == 0) path = "\\\\?\\hid#stub";
    if (dir == NULL || *dir == 0) dir = "/tmp/hid-stub";
    if (lpFileName == NULL || strcasecmp(lpFileName, path) != 0) {
        errno = ENOENT;
        return INVALID_HANDLE_VALUE;
    }
    if (dwCreationDisposition != OPEN_EXISTING) {
        errno = EINVAL;
        return INVALID_HANDLE_VALUE;
    }
    pthread_mutex_lock(&lock);
    for (int i = 0; i < MAX_HANDLES; i++) {
        if (!handles[i].in_use) {
            handles[i].in_use = 1;
            snprintf(handles[i].dir, sizeof handles[i].dir, "%s", dir);
            handles[i].input_offset = 0;
            pthread_mutex_unlock(&lock);
            return (intptr_t)&handles[i];
        }
    }
    pthread_mutex_unlock(&lock);
    errno = EMFILE;
    return INVALID_HANDLE_VALUE;
}

BOOL CloseHandle(intptr_t hObject)
{
    pthread_mutex_lock(&lock);
    handle_t *h = find_handle(hObject);
    if (h != NULL) h->in_use = 0;
    pthread_mutex_unlock(&lock);
    if (h == NULL) { errno = EBADF; return FALSE; }
    return TRUE;
}

/* ---- HidD_ ---- */

BOOL HidD_GetPreparsedData(intptr_t device, void **PreparsedData)
{
    if (find_handle(device) == NULL) { errno = EBADF; return FALSE; }
    preparsed_t *pp = malloc(sizeof *pp);
    if (pp == NULL) { errno = ENOMEM; return FALSE; }
    pp->magic = PREPARSED_MAGIC;
    *PreparsedData = pp;
    return TRUE;
}

BOOL HidD_FreePreparsedData(void *PreparsedData)
{
    if (!preparsed_ok(PreparsedData)) { errno = EINVAL; return FALSE; }
    ((preparsed_t *)PreparsedData)->magic = 0;
    free(PreparsedData);
    return TRUE;
}

BOOL HidD_GetAttributes(intptr_t device, HIDD_ATTRIBUTES *a)
{
    if (find_handle(device) == NULL) { errno = EBADF; return FALSE; }
    a->Size = sizeof *a;
    a->VendorID = 0x1209;
    a->ProductID = 0x0001;
    a->VersionNumber = 0x0100;
    return TRUE;
}

/* Writes an ASCII string as UTF-16LE with its terminator; BufferLength is in bytes. */
static BOOL put_string(intptr_t device, const char *s, uint8_t *buffer, uint32_t length)
{
    if (find_handle(device) == NULL) { errno = EBADF; return FALSE; }
    size_t n = strlen(s);
    if ((n + 1) * 2 > length) { errno = ENOBUFS; return FALSE; }
    for (size_t i = 0; i <= n; i++) {
        buffer[2 * i] = (uint8_t)s[i];
        buffer[2 * i + 1] = 0;
    }
    return TRUE;
}

BOOL HidD_GetManufacturerString(intptr_t device, uint8_t *buffer, uint32_t length)
{
    return put_string(device, dev_strings[1], buffer, length);
}

BOOL HidD_GetProductString(intptr_t device, uint8_t *buffer, uint32_t length)
{
    return put_string(device, dev_strings[2], buffer, length);
}

BOOL HidD_GetSerialNumberString(intptr_t device, uint8_t *buffer, uint32_t length)
{
    return put_string(device, dev_strings[3], buffer, length);
}

/* Index 0 is the language table (LANGID 0x0409), 1-3 the strings above. */
BOOL HidD_GetIndexedString(intptr_t device, uint32_t index, uint8_t *buffer, uint32_t length)
{
    if (index == 0) {
        if (find_handle(device) == NULL) { errno = EBADF; return FALSE; }
        if (length < 2) { errno = ENOBUFS; return FALSE; }
        buffer[0] = 0x09;
        buffer[1] = 0x04;
        if (length >= 4) buffer[2] = buffer[3] = 0;
        return TRUE;
    }
    if (index > 3) { errno = EINVAL; return FALSE; }
    return put_string(device, dev_strings[index], buffer, length);
}

/* Parses "00 05 80" into bytes; returns the count, or -1 on a bad character. */
static int parse_hex_line(const char *line, uint8_t *out, int max)
{
    int n = 0;
    const char *p = line;
    while (*p) {
        while (isspace((unsigned char)*p)) p++;
        if (*p == 0) break;
        char *end;
        unsigned long v = strtoul(p, &end, 16);
        if (end == p || v > 0xFF || (*end && !isspace((unsigned char)*end))) return -1;
        if (n >= max) return -1;
        out[n++] = (uint8_t)v;
        p = end;
    }
    return n;
}

BOOL HidD_GetInputReport(intptr_t device, uint8_t *buffer, uint32_t length)
{
    pthread_mutex_lock(&lock);
    handle_t *h = find_handle(device);
    if (h == NULL) { pthread_mutex_unlock(&lock); errno = EBADF; return FALSE; }
    if (length != report_length[HidP_Input] || buffer[0] != 0) {
        pthread_mutex_unlock(&lock);
        errno = EINVAL;
        return FALSE;
    }
    char name[4200];
    snprintf(name, sizeof name, "%s/input.hex", h->dir);
    FILE *f = fopen(name, "r");
    BOOL ok = FALSE;
    if (f != NULL) {
        fseek(f, 0, SEEK_END);
        if (ftell(f) < h->input_offset) h->input_offset = 0;
        fseek(f, h->input_offset, SEEK_SET);
        char line[1024];
        while (!ok && fgets(line, sizeof line, f) != NULL) {
            size_t len = strlen(line);
            if (len == 0 || line[len - 1] != '\n') break; /* line not complete yet */
            h->input_offset += (long)len;
            uint8_t bytes[64];
            int n = parse_hex_line(line, bytes, (int)sizeof bytes);
            if (n == 0) continue;
            if (n != (int)length || bytes[0] != 0) {
                line[len - 1] = 0;
                fprintf(stderr, "hid stand-in: %s: skipped \"%s\" (an input report is %u bytes starting 00)\n",
                        name, line, (unsigned)length);
                continue;
            }
            memcpy(buffer, bytes, length);
            ok = TRUE;
        }
        fclose(f);
    }
    pthread_mutex_unlock(&lock);
    if (!ok) errno = EAGAIN;
    return ok;
}

static BOOL append_report(intptr_t device, const char *file, int type, const uint8_t *buffer, uint32_t length)
{
    pthread_mutex_lock(&lock);
    handle_t *h = find_handle(device);
    if (h == NULL) { pthread_mutex_unlock(&lock); errno = EBADF; return FALSE; }
    if (length != report_length[type] || buffer[0] != 0) {
        pthread_mutex_unlock(&lock);
        errno = EINVAL;
        return FALSE;
    }
    mkdir(h->dir, 0777);
    char name[4200];
    snprintf(name, sizeof name, "%s/%s", h->dir, file);
    FILE *f = fopen(name, "a");
    if (f == NULL) { pthread_mutex_unlock(&lock); return FALSE; }
    for (uint32_t i = 0; i < length; i++)
        fprintf(f, i ? " %02X" : "%02X", buffer[i]);
    fputc('\n', f);
    fclose(f);
    pthread_mutex_unlock(&lock);
    return TRUE;
}

BOOL HidD_SetOutputReport(intptr_t device, const uint8_t *buffer, uint32_t length)
{
    return append_report(device, "output.hex", HidP_Output, buffer, length);
}

BOOL HidD_SetFeature(intptr_t device, const uint8_t *buffer, uint32_t length)
{
    return append_report(device, "feature.hex", HidP_Feature, buffer, length);
}

/* ---- HidP_ ---- */

int32_t HidP_GetCaps(void *pp, HIDP_CAPS *caps)
{
    if (!preparsed_ok(pp)) return HIDP_STATUS_INVALID_PREPARSED_DATA;
    uint16_t buttons[3] = { 0 }, values[3] = { 0 }, indices[3] = { 0 };
    for (size_t i = 0; i < NFIELDS; i++) {
        if (fields[i].is_button) buttons[fields[i].type]++;
        else values[fields[i].type]++;
        indices[fields[i].type] += (uint16_t)field_count(&fields[i]);
    }
    memset(caps, 0, sizeof *caps);
    caps->Usage = nodes[0].LinkUsage;
    caps->UsagePage = nodes[0].LinkUsagePage;
    caps->InputReportByteLength = report_length[HidP_Input];
    caps->OutputReportByteLength = report_length[HidP_Output];
    caps->FeatureReportByteLength = report_length[HidP_Feature];
    caps->NumberLinkCollectionNodes = NNODES;
    caps->NumberInputButtonCaps = buttons[0];
    caps->NumberInputValueCaps = values[0];
    caps->NumberInputDataIndices = indices[0];
    caps->NumberOutputButtonCaps = buttons[1];
    caps->NumberOutputValueCaps = values[1];
    caps->NumberOutputDataIndices = indices[1];
    caps->NumberFeatureButtonCaps = buttons[2];
    caps->NumberFeatureValueCaps = values[2];
    caps->NumberFeatureDataIndices = indices[2];
    return HIDP_STATUS_SUCCESS;
}

/* The caller declares the length as a 64-bit ULong. */
int32_t HidP_GetLinkCollectionNodes(HIDP_LINK_COLLECTION_NODE *list, uint64_t *length, void *pp)
{
    if (!preparsed_ok(pp)) return HIDP_STATUS_INVALID_PREPARSED_DATA;
    if (*length < NNODES) {
        *length = NNODES;
        return HIDP_STATUS_BUFFER_TOO_SMALL;
    }
    memcpy(list, nodes, sizeof nodes);
    *length = NNODES;
    return HIDP_STATUS_SUCCESS;
}

/* Fills the fields common to button and value caps. */
#define FILL_CAPS(c, f)                                                   \
    do {                                                                  \
        (c)->UsagePage = (f)->usage_page;                                 \
        (c)->ReportID = 0;                                                \
        (c)->BitField = 0x02; /* Data, Variable, Absolute */              \
        (c)->LinkCollection = (f)->link_collection;                       \
        (c)->LinkUsage = nodes[(f)->link_collection].LinkUsage;           \
        (c)->LinkUsagePage = nodes[(f)->link_collection].LinkUsagePage;   \
        (c)->IsAbsolute = 1;                                              \
        (c)->ReportCount = (uint16_t)field_count(f);                      \
        if ((f)->usage_min != (f)->usage_max) {                           \
            (c)->IsRange = 1;                                             \
            (c)->u.Range.UsageMin = (f)->usage_min;                       \
            (c)->u.Range.UsageMax = (f)->usage_max;                       \
            (c)->u.Range.DataIndexMin = (f)->data_index_min;              \
            (c)->u.Range.DataIndexMax =                                   \
                (uint16_t)((f)->data_index_min + field_count(f) - 1);     \
        } else {                                                          \
            (c)->u.NotRange.Usage = (f)->usage_min;                       \
            (c)->u.NotRange.DataIndex = (f)->data_index_min;              \
        }                                                                 \
    } while (0)

static int32_t get_caps(int type, int buttons, void *list, uint16_t *length, void *pp)
{
    if (!preparsed_ok(pp)) return HIDP_STATUS_INVALID_PREPARSED_DATA;
    if (type < HidP_Input || type > HidP_Feature) return HIDP_STATUS_INVALID_REPORT_TYPE;
    uint16_t count = 0;
    for (size_t i = 0; i < NFIELDS; i++)
        if (fields[i].type == type && fields[i].is_button == buttons) count++;
    if (count == 0) {
        *length = 0;
        return HIDP_STATUS_USAGE_NOT_FOUND;
    }
    if (*length < count) {
        *length = count;
        return HIDP_STATUS_BUFFER_TOO_SMALL;
    }
    uint16_t n = 0;
    for (size_t i = 0; i < NFIELDS; i++) {
        const field_t *f = &fields[i];
        if (f->type != type || f->is_button != buttons) continue;
        if (buttons) {
            HIDP_BUTTON_CAPS *c = (HIDP_BUTTON_CAPS *)list + n++;
            memset(c, 0, sizeof *c);
            FILL_CAPS(c, f);
        } else {
            HIDP_VALUE_CAPS *c = (HIDP_VALUE_CAPS *)list + n++;
            memset(c, 0, sizeof *c);
            FILL_CAPS(c, f);
            c->BitSize = f->bit_size;
            c->LogicalMin = f->logical_min;
            c->LogicalMax = f->logical_max;
        }
    }
    *length = n;
    return HIDP_STATUS_SUCCESS;
}

int32_t HidP_GetButtonCaps(int32_t type, HIDP_BUTTON_CAPS *list, uint16_t *length, void *pp)
{
    return get_caps(type, 1, list, length, pp);
}

int32_t HidP_GetValueCaps(int32_t type, HIDP_VALUE_CAPS *list, uint16_t *length, void *pp)
{
    return get_caps(type, 0, list, length, pp);
}

uint32_t HidP_MaxDataListLength(int32_t type, void *pp)
{
    if (!preparsed_ok(pp)) return 0;
    uint32_t n = 0;
    for (size_t i = 0; i < NFIELDS; i++)
        if (fields[i].type == type) n += field_count(&fields[i]);
    return n;
}

static int32_t check_report(int type, const uint8_t *report, uint32_t length, void *pp)
{
    if (!preparsed_ok(pp)) return HIDP_STATUS_INVALID_PREPARSED_DATA;
    if (type < HidP_Input || type > HidP_Feature) return HIDP_STATUS_INVALID_REPORT_TYPE;
    if (length != report_length[type]) return HIDP_STATUS_INVALID_REPORT_LENGTH;
    if (report[0] != 0) return HIDP_STATUS_INCOMPATIBLE_REPORT_ID;
    return HIDP_STATUS_SUCCESS;
}

/* Lists the pressed buttons (On) and every value of the report. */
int32_t HidP_GetData(int32_t type, HIDP_DATA *list, uint32_t *length, void *pp,
                     const uint8_t *report, uint32_t reportLength)
{
    int32_t status = check_report(type, report, reportLength, pp);
    if (status != HIDP_STATUS_SUCCESS) return status;
    uint32_t n = 0;
    for (size_t i = 0; i < NFIELDS; i++) {
        const field_t *f = &fields[i];
        if (f->type != type) continue;
        for (unsigned k = 0; k < field_count(f); k++) {
            uint32_t raw = f->is_button ? get_bits(report, f->bit_offset + k, 1)
                                        : get_bits(report, f->bit_offset, f->bit_size);
            if (f->is_button && raw == 0) continue;
            if (n < *length) {
                list[n].DataIndex = (uint16_t)(f->data_index_min + k);
                list[n].Reserved = 0;
                list[n].v.RawValue = raw;
            }
            n++;
        }
    }
    status = n > *length ? HIDP_STATUS_BUFFER_TOO_SMALL : HIDP_STATUS_SUCCESS;
    *length = n;
    return status;
}

/* Sets (On) or clears a button, or writes a value; stops at the first entry that fails
 * and returns its index in DataLength. */
int32_t HidP_SetData(int32_t type, HIDP_DATA *list, uint32_t *length, void *pp,
                     uint8_t *report, uint32_t reportLength)
{
    int32_t status = check_report(type, report, reportLength, pp);
    if (status != HIDP_STATUS_SUCCESS) return status;
    for (uint32_t i = 0; i < *length; i++) {
        unsigned sub;
        const field_t *f = find_data_index(type, list[i].DataIndex, &sub);
        if (f == NULL) { *length = i; return HIDP_STATUS_DATA_INDEX_NOT_FOUND; }
        if (f->is_button) {
            set_bits(report, f->bit_offset + sub, 1, list[i].v.On ? 1 : 0);
        } else {
            if (f->bit_size < 32 && list[i].v.RawValue >> f->bit_size) {
                *length = i;
                return HIDP_STATUS_VALUE_OUT_OF_RANGE;
            }
            set_bits(report, f->bit_offset, f->bit_size, list[i].v.RawValue);
        }
    }
    return HIDP_STATUS_SUCCESS;
}

int32_t HidP_InitializeReportForID(int32_t type, uint8_t reportID, void *pp,
                                   uint8_t *report, uint32_t reportLength)
{
    if (!preparsed_ok(pp)) return HIDP_STATUS_INVALID_PREPARSED_DATA;
    if (type < HidP_Input || type > HidP_Feature) return HIDP_STATUS_INVALID_REPORT_TYPE;
    if (reportLength != report_length[type]) return HIDP_STATUS_INVALID_REPORT_LENGTH;
    if (reportID != 0 || HidP_MaxDataListLength(type, pp) == 0) return HIDP_STATUS_REPORT_DOES_NOT_EXIST;
    memset(report, 0, reportLength); /* no field of this device has a null value */
    report[0] = reportID;
    return HIDP_STATUS_SUCCESS;
}

/* The device's descriptor has no unknown global items. */
int32_t HidP_GetExtendedAttributes(int32_t type, uint16_t dataIndex, void *pp,
                                   HIDP_EXTENDED_ATTRIBUTES *attributes, uint32_t *length)
{
    unsigned sub;
    if (!preparsed_ok(pp)) return HIDP_STATUS_INVALID_PREPARSED_DATA;
    if (find_data_index(type, dataIndex, &sub) == NULL) return HIDP_STATUS_DATA_INDEX_NOT_FOUND;
    if (*length < sizeof *attributes) {
        *length = sizeof *attributes;
        return HIDP_STATUS_BUFFER_TOO_SMALL;
    }
    memset(attributes, 0, sizeof *attributes);
    attributes->NumGlobalUnknowns = 0;
    attributes->GlobalUnknowns = (HIDP_UNKNOWN_TOKEN *)(attributes + 1);
    *length = sizeof *attributes;
    return HIDP_STATUS_SUCCESS;
}
