/* Stand-in for the Windows setupapi.dll calls of RX888toRSS's Rx888Detection (mapped to it by a
 * dllmap in RX888toRSS's App.config). It lists a USB root hub and, as the RX888_STATE environment
 * variable says, the simulated RX888 of the CyUSB stand-in: "bootloader" (PID 00F3) or
 * "operational" (PID 00F1); otherwise no RX888. Errors are reported in errno, which Mono hands to
 * Marshal.GetLastWin32Error. Build: gcc -shared -fPIC -o libsetupapi.so setupapi.c */
#include <errno.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define ERROR_INVALID_DATA 13
#define ERROR_INSUFFICIENT_BUFFER 122
#define ERROR_NO_MORE_ITEMS 259
#define ERROR_INVALID_USER_BUFFER 1784
#define SPDRP_DEVICEDESC 0x0
#define REG_SZ 1

typedef struct {
    uint32_t cbSize;
    unsigned char classGuid[16];
    uint32_t devInst;
    uintptr_t reserved;
} SP_DEVINFO_DATA;

typedef struct {
    const char *instanceId;
    const char *description;
} device_entry;

typedef struct {
    int count;
    device_entry devices[2];
} device_set;

void *SetupDiGetClassDevsW(void *classGuid, const uint16_t *enumerator, void *hwndParent, uint32_t flags)
{
    device_set *set = calloc(1, sizeof(device_set));
    const char *state = getenv("RX888_STATE");
    set->devices[set->count++] = (device_entry){ "USB\\ROOT_HUB30\\4&1A2B3C4D&0&0", "USB Root Hub (USB 3.0)" };
    if (state && strcasecmp(state, "bootloader") == 0)
        set->devices[set->count++] = (device_entry){ "USB\\VID_04B4&PID_00F3\\5&2C6E7F1&0&1", "FX3 bootloader" };
    else if (state && strcasecmp(state, "operational") == 0)
        set->devices[set->count++] = (device_entry){ "USB\\VID_04B4&PID_00F1\\5&2C6E7F1&0&1", "RX888 MkII" };
    return set;
}

int SetupDiEnumDeviceInfo(device_set *set, uint32_t index, SP_DEVINFO_DATA *data)
{
    if (data->cbSize != sizeof(SP_DEVINFO_DATA)) { errno = ERROR_INVALID_USER_BUFFER; return 0; }
    if (index >= (uint32_t)set->count) { errno = ERROR_NO_MORE_ITEMS; return 0; }
    memset(data->classGuid, 0, sizeof data->classGuid);
    data->devInst = index + 1;
    return 1;
}

/* Copies an ASCII text as UTF-16 with its terminator; required counts characters or bytes. */
static int copy_text(const char *text, uint16_t *buffer, uint32_t capacity, uint32_t *required, int inBytes)
{
    uint32_t length = (uint32_t)strlen(text) + 1;
    if (required) *required = inBytes ? length * 2 : length;
    if ((inBytes ? length * 2 : length) > capacity) { errno = ERROR_INSUFFICIENT_BUFFER; return 0; }
    for (uint32_t i = 0; i < length; i++) buffer[i] = (unsigned char)text[i];
    return 1;
}

int SetupDiGetDeviceInstanceIdW(device_set *set, SP_DEVINFO_DATA *data, uint16_t *buffer, uint32_t size, uint32_t *required)
{
    if (data->devInst < 1 || data->devInst > (uint32_t)set->count) { errno = ERROR_INVALID_DATA; return 0; }
    return copy_text(set->devices[data->devInst - 1].instanceId, buffer, size, required, 0);
}

/* Only the device description is held; asking for any other property fails as a missing one. */
int SetupDiGetDeviceRegistryPropertyW(device_set *set, SP_DEVINFO_DATA *data, uint32_t property, uint32_t *type,
                                      unsigned char *buffer, uint32_t size, uint32_t *required)
{
    if (data->devInst < 1 || data->devInst > (uint32_t)set->count || property != SPDRP_DEVICEDESC) {
        errno = ERROR_INVALID_DATA;
        return 0;
    }
    if (type) *type = REG_SZ;
    return copy_text(set->devices[data->devInst - 1].description, (uint16_t *)buffer, size, required, 1);
}

int SetupDiDestroyDeviceInfoList(device_set *set)
{
    free(set);
    return 1;
}
