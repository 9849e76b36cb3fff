/*
 * Stand-in for the Windows HID API and for the RF switch units attached to it. It is not the
 * Windows code: it exports the kernel32.dll, hid.dll and setupapi.dll functions that the library
 * declares, under their plain names, and acts as the units itself, so that the library runs on
 * Linux. One build serves all three names (libkernel32.dll.so, libhid.dll.so,
 * libsetupapi.dll.so are links to it), so one state serves every handle.
 *
 * The attached devices come from U1816X_STUB_DEVICES, entries "VID:PID:PRODUCT:SERIAL" (VID and
 * PID in hex) separated by ';'. An entry ending in ":held" is a unit that another process holds:
 * it opens with zero access but refuses read and write access. A handle opened with read or
 * write access is one end of a SOCK_SEQPACKET socket pair; a thread on the other end answers
 * each 65-byte output report (report ID 0, a text command from byte 1) with one 65-byte input
 * report.
 */
#include <fcntl.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <unistd.h>

#define REPORT_LEN 65
#define MAX_DEVICES 32
#define MAX_FDS 4096
#define GENERIC_READ 0x80000000u
#define GENERIC_WRITE 0x40000000u
#define HIDP_STATUS_SUCCESS 0x00110000
#define HIDP_STATUS_INVALID_PREPARSED_DATA ((int32_t)0xC0110001)

typedef struct { uint32_t Data1; uint16_t Data2, Data3; uint8_t Data4[8]; } GUID;
typedef struct { uint32_t cbSize; GUID InterfaceClassGuid; uint32_t Flags; uintptr_t Reserved; } SP_DEVICE_INTERFACE_DATA;
typedef struct { uint32_t Size; uint16_t VendorID, ProductID, VersionNumber; } HIDD_ATTRIBUTES;
typedef struct {
    uint16_t Usage, UsagePage, InputReportByteLength, OutputReportByteLength, FeatureReportByteLength;
    uint16_t Reserved[17];
    uint16_t Counts[10];
} HIDP_CAPS;

static const GUID hid_guid = {0x4D1E55B2, 0xF16F, 0x11CF, {0x88, 0xCB, 0x00, 0x11, 0x11, 0x00, 0x00, 0x30}};

struct device {
    unsigned vid, pid;
    char product[64], serial[64], path[160];
    int rfpath[3];                 /* per switch 1-2; 0 = all paths open */
    unsigned long closings[3][7];  /* per switch 1-2 and path 1-6 */
    int cyclestat;
    int held;
};

static struct device devices[MAX_DEVICES];
static int ndevices;
static int fd_device[MAX_FDS];     /* device index + 1 for each handle handed out, else 0 */
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

__attribute__((constructor)) static void load_devices(void)
{
    const char *env = getenv("U1816X_STUB_DEVICES");
    char *list, *entry, *save;

    if (!env)
        return;
    list = strdup(env);
    for (entry = strtok_r(list, ";", &save); entry && ndevices < MAX_DEVICES; entry = strtok_r(NULL, ";", &save)) {
        struct device *d = &devices[ndevices];
        char flag[8] = "";
        if (sscanf(entry, "%x:%x:%63[^:]:%63[^:]:%7s", &d->vid, &d->pid, d->product, d->serial, flag) < 4)
            continue;
        d->held = !strcmp(flag, "held");
        snprintf(d->path, sizeof d->path, "\\\\?\\hid#vid_%04x&pid_%04x#%d#{4d1e55b2-f16f-11cf-88cb-001111000030}",
                 d->vid, d->pid, ndevices);
        ndevices++;
    }
    free(list);
}

static struct device *device_of(intptr_t handle)
{
    if (handle < 0 || handle >= MAX_FDS || !fd_device[handle])
        return NULL;
    return &devices[fd_device[handle] - 1];
}

/* Moving a switch onto another path 1-6 closes that path's relay once. */
static void set_path(struct device *d, int sw, int path)
{
    if (path != d->rfpath[sw] && path > 0)
        d->closings[sw][path]++;
    d->rfpath[sw] = path;
}

/* True when s holds exactly fmt, its conversions all made. */
#define SCAN(s, fmt, ...) (n = -1, sscanf(s, fmt "%n", __VA_ARGS__, &n), n >= 0 && (s)[n] == 0)
#define SWITCH_OK(s) ((s) >= 1 && (s) <= 2)
#define PATH_OK(p) ((p) >= 0 && (p) <= 6)

static void answer(struct device *d, const char *cmd, char *out, size_t len)
{
    int a, b, n, sw, p;

    if (!strcmp(cmd, "SYST:MODEL?"))
        snprintf(out, len, "%s", d->product);
    else if (!strcmp(cmd, "SYST:SN?"))
        snprintf(out, len, "%s", d->serial);
    else if (!strcmp(cmd, "SYST:FWREV?"))
        snprintf(out, len, "A.01.02");
    else if (!strcmp(cmd, "SYST:RFPATH2?"))
        snprintf(out, len, "%d,%d", d->rfpath[1], d->rfpath[2]);
    else if (SCAN(cmd, "SYST:RFPATH2 %d,%d", &a, &b) && PATH_OK(a) && PATH_OK(b)) {
        set_path(d, 1, a);
        set_path(d, 2, b);
        snprintf(out, len, "Completed");
    } else if (SCAN(cmd, "SYST:RFPATH %d,%d", &a, &b) && SWITCH_OK(a) && PATH_OK(b)) {
        set_path(d, a, b);
        snprintf(out, len, "Completed");
    } else if (SCAN(cmd, "SYST:RFPATH %d?", &a) && SWITCH_OK(a))
        snprintf(out, len, "%d", d->rfpath[a]);
    else if (SCAN(cmd, "SYST:SWCYCLE %d,%d?", &a, &b) && SWITCH_OK(a) && PATH_OK(b) && b > 0)
        snprintf(out, len, "%lu", d->closings[a][b]);
    else if (SCAN(cmd, "SYST:MEMCLC %d", &a) && SWITCH_OK(a)) {
        memset(d->closings[a], 0, sizeof d->closings[a]);
        snprintf(out, len, "Completed");
    } else if (!strcmp(cmd, "SYST:CYCLESTAT?"))
        snprintf(out, len, "%d", d->cyclestat);
    else if (SCAN(cmd, "SYST:CYCLESTAT %d", &a) && (a == 0 || a == 1)) {
        d->cyclestat = a;
        snprintf(out, len, "Completed");
    } else if (!strcmp(cmd, "SYST:INITCYCLE")) {
        if (!d->cyclestat) {
            snprintf(out, len, "Hardware error!");
            return;
        }
        /* Each relay closes once; each switch ends on the path it had. */
        for (sw = 1; sw <= 2; sw++)
            for (p = 1; p <= 6; p++)
                d->closings[sw][p]++;
        snprintf(out, len, "Completed");
    } else
        snprintf(out, len, "Syntax error!");
}

/* The unit's side of one read/write handle: one reply for each command, until the handle closes. */
static void *serve(void *arg)
{
    int fd = (int)((intptr_t)arg / MAX_DEVICES);
    struct device *d = &devices[(intptr_t)arg % MAX_DEVICES];
    unsigned char in[REPORT_LEN + 1], out[REPORT_LEN];
    ssize_t got;

    while ((got = recv(fd, in, REPORT_LEN, 0)) > 0) {
        in[got] = 0;
        memset(out, 0, sizeof out);
        pthread_mutex_lock(&lock);
        answer(d, (char *)in + 1, (char *)out + 1, REPORT_LEN - 1);
        pthread_mutex_unlock(&lock);
        if (send(fd, out, REPORT_LEN, MSG_NOSIGNAL) < 0)
            break;
    }
    close(fd);
    return NULL;
}

/* kernel32.dll */

intptr_t CreateFile(const char *name, uint32_t access, uint32_t share, void *security, uint32_t disposition,
                    uint32_t flags, void *template_file)
{
    int i, fd = -1, sv[2];
    pthread_t thread;

    for (i = 0; name && i < ndevices; i++)
        if (!strcmp(name, devices[i].path))
            break;
    if (!name || i == ndevices || (devices[i].held && (access & (GENERIC_READ | GENERIC_WRITE))))
        return -1;
    if (!(access & (GENERIC_READ | GENERIC_WRITE)))
        fd = open("/dev/null", O_RDWR | O_CLOEXEC);
    else if (socketpair(AF_UNIX, SOCK_SEQPACKET | SOCK_CLOEXEC, 0, sv) == 0) {
        if (pthread_create(&thread, NULL, serve, (void *)((intptr_t)sv[1] * MAX_DEVICES + i)) == 0) {
            pthread_detach(thread);
            fd = sv[0];
        } else {
            close(sv[0]);
            close(sv[1]);
        }
    }
    if (fd < 0 || fd >= MAX_FDS) {
        if (fd >= 0)
            close(fd);
        return -1;
    }
    fd_device[fd] = i + 1;
    return fd;
}

/* setupapi.dll: a device information set is the number of interfaces it lists. */

void *SetupDiGetClassDevs(const GUID *guid, const char *enumerator, void *parent, uint32_t flags)
{
    int *count = malloc(sizeof *count);
    *count = guid && !memcmp(guid, &hid_guid, sizeof hid_guid) ? ndevices : 0;
    return count;
}

int SetupDiEnumDeviceInterfaces(void *set, void *info, const GUID *guid, uint32_t index, SP_DEVICE_INTERFACE_DATA *data)
{
    if (!set || !data || data->cbSize != sizeof *data || index >= (uint32_t)*(int *)set)
        return 0;
    data->InterfaceClassGuid = *guid;
    data->Flags = 1;
    data->Reserved = index;
    return 1;
}

int SetupDiGetDeviceInterfaceDetail(void *set, SP_DEVICE_INTERFACE_DATA *data, void *detail, uint32_t size,
                                    uint32_t *required, void *info)
{
    const char *path = devices[data->Reserved].path;
    uint32_t need = 4 + strlen(path) + 1;

    if (required)
        *required = need;
    if (!detail || size < need)
        return 0;
    strcpy((char *)detail + 4, path);
    return 1;
}

int SetupDiDestroyDeviceInfoList(void *set)
{
    free(set);
    return 1;
}

/* hid.dll */

void HidD_GetHidGuid(GUID *guid)
{
    *guid = hid_guid;
}

unsigned char HidD_GetAttributes(intptr_t handle, HIDD_ATTRIBUTES *attributes)
{
    struct device *d = device_of(handle);
    if (!d)
        return 0;
    attributes->VendorID = d->vid;
    attributes->ProductID = d->pid;
    attributes->VersionNumber = 0x0100;
    return 1;
}

static unsigned char copy_string(const char *s, char *buffer, uint32_t length)
{
    if (strlen(s) + 1 > length)
        return 0;
    strcpy(buffer, s);
    return 1;
}

unsigned char HidD_GetSerialNumberString(intptr_t handle, char *buffer, uint32_t length)
{
    struct device *d = device_of(handle);
    return d && copy_string(d->serial, buffer, length);
}

unsigned char HidD_GetProductString(intptr_t handle, char *buffer, uint32_t length)
{
    struct device *d = device_of(handle);
    return d && copy_string(d->product, buffer, length);
}

unsigned char HidD_GetPreparsedData(intptr_t handle, void **preparsed)
{
    if (!device_of(handle))
        return 0;
    *preparsed = malloc(REPORT_LEN);
    return 1;
}

int32_t HidP_GetCaps(void *preparsed, HIDP_CAPS *caps)
{
    if (!preparsed)
        return HIDP_STATUS_INVALID_PREPARSED_DATA;
    memset(caps, 0, sizeof *caps);
    caps->UsagePage = 0xFF00;
    caps->Usage = 1;
    caps->InputReportByteLength = REPORT_LEN;
    caps->OutputReportByteLength = REPORT_LEN;
    return HIDP_STATUS_SUCCESS;
}

unsigned char HidD_FreePreparsedData(void *preparsed)
{
    free(preparsed);
    return 1;
}

unsigned char HidD_GetNumInputBuffers(intptr_t handle, uint32_t *count)
{
    if (!device_of(handle))
        return 0;
    *count = 32;
    return 1;
}

/* Drops the input reports not yet read. */
unsigned char HidD_FlushQueue(intptr_t handle)
{
    unsigned char report[REPORT_LEN];
    if (!device_of(handle))
        return 0;
    while (recv(handle, report, sizeof report, MSG_DONTWAIT) > 0)
        ;
    return 1;
}
