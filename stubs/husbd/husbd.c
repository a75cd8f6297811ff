/* Stand-in for the drives' USB driver, husbd.dll (and its older version, mapped to the same
 * library in SoltezoModbusComm.dll.config): the entry points UnsafeNativeMethods declares, with
 * their return codes, presenting the drives below. Each answers Modbus RTU frames,
 * [USB header][address][PDU][CRC-16], from its table (stubs/drive). A reply is ready as soon as
 * the request is sent; a receive with nothing pending waits out its timeout, as the driver does
 * when the drive stays silent. */
#include <unistd.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include "../drive/drive.h"

#define MASK_VENDOR 4
#define MASK_PRODUCT 8
#define MASK_SLAVE 32
#define RECV_TIMEOUT (-1)
#define NONEXISTENCE (-3)

struct usb_device {
    uint16_t vendor, product;
    const char *serial;
    uint8_t header[2];
    uint8_t unit;
    struct drive drive;
    uint8_t received[1024];
    int received_length;
};

static struct usb_device devices[] = {
    { 0x1A2B, 0x0001, "000000000001", { 0xA5, 0x5A }, 1 },
    { 0x1A2B, 0x0001, "000000000002", { 0xA5, 0x5A }, 3 },
};
#define DEVICE_COUNT ((int)(sizeof devices / sizeof devices[0]))
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static int initialized;

static struct usb_device *device(intptr_t handle)
{
    if (!initialized) {
        for (int i = 0; i < DEVICE_COUNT; i++)
            drive_init(&devices[i].drive, devices[i].unit, 0x5358, 0x0100);
        initialized = 1;
    }
    return handle >= 1 && handle <= DEVICE_COUNT ? &devices[handle - 1] : NULL;
}

intptr_t Husbd_Open_mask(uint32_t flag, uint16_t vendor, uint16_t product, const char *slave, uint32_t size)
{
    (void)size;
    for (int i = 0; i < DEVICE_COUNT; i++) {
        if ((flag & MASK_VENDOR) && devices[i].vendor != vendor) continue;
        if ((flag & MASK_PRODUCT) && devices[i].product != product) continue;
        if ((flag & MASK_SLAVE) && (slave == NULL || strcmp(devices[i].serial, slave) != 0)) continue;
        return i + 1;
    }
    return -1;
}

uint32_t Husbd_Check(intptr_t handle) { return device(handle) ? 0 : 2; }
int Husbd_Close(intptr_t handle) { return device(handle) != NULL; }
int Husbd_ResetDevice(intptr_t handle) { return device(handle) != NULL; }
int Husbd_BulkStart(intptr_t handle) { return device(handle) != NULL; }
int Husbd_BulkStop(intptr_t handle) { return device(handle) != NULL; }

int Husbd_VendorRequest(intptr_t handle, int dir_in, uint8_t recipient, uint8_t request,
                        uint16_t value, uint16_t index, uint16_t length, void *data)
{
    (void)dir_in; (void)recipient; (void)request; (void)value; (void)index; (void)length; (void)data;
    return device(handle) != NULL;
}

int Husbd_ClearBuff(intptr_t handle)
{
    pthread_mutex_lock(&lock);
    struct usb_device *d = device(handle);
    if (d) d->received_length = 0;
    pthread_mutex_unlock(&lock);
    return d != NULL;
}

/* A frame for the drive's address with a good CRC is answered; any other is ignored. */
int Husbd_Send(intptr_t handle, const uint8_t *buffer, uint32_t length, uint32_t *written, uint32_t timeout)
{
    (void)timeout;
    pthread_mutex_lock(&lock);
    struct usb_device *d = device(handle);
    if (!d) { pthread_mutex_unlock(&lock); return NONEXISTENCE; }
    *written = length;
    int header = sizeof d->header, frame = (int)length - header;
    if (frame >= 4 && buffer[header] == d->drive.unit && memcmp(buffer, d->header, header) == 0
        && drive_crc16(buffer + header, frame - 2) == (buffer[length - 2] | buffer[length - 1] << 8)) {
        uint8_t reply[300];
        memcpy(reply, d->header, header);
        reply[header] = d->drive.unit;
        int n = header + 1 + drive_answer(&d->drive, buffer + header + 1, frame - 3, reply + header + 1);
        uint16_t crc = drive_crc16(reply + header, n - header);
        reply[n++] = (uint8_t)crc;
        reply[n++] = (uint8_t)(crc >> 8);
        if (d->received_length + n <= (int)sizeof d->received) {
            memcpy(d->received + d->received_length, reply, n);
            d->received_length += n;
        }
    }
    pthread_mutex_unlock(&lock);
    return 0;
}

int Husbd_Receive(intptr_t handle, uint8_t *buffer, uint32_t size, uint32_t *read, uint32_t timeout)
{
    pthread_mutex_lock(&lock);
    struct usb_device *d = device(handle);
    int result = NONEXISTENCE;
    if (d) {
        int n = d->received_length < (int)size ? d->received_length : (int)size;
        memcpy(buffer, d->received, n);
        memmove(d->received, d->received + n, d->received_length - n);
        d->received_length -= n;
        *read = (uint32_t)n;
        result = n > 0 ? 0 : RECV_TIMEOUT;
    }
    pthread_mutex_unlock(&lock);
    if (result == RECV_TIMEOUT) usleep(timeout * 1000);
    return result;
}

int Husbd_GetReceiveSize(intptr_t handle, uint32_t *size)
{
    pthread_mutex_lock(&lock);
    struct usb_device *d = device(handle);
    if (d) *size = (uint32_t)d->received_length;
    pthread_mutex_unlock(&lock);
    return d ? 0 : -2;
}

/* For the WMI stand-in: the presented devices' ids, "USB\VID_xxxx&PID_yyyy\serial", one a line. */
int Husbd_StandIn_DeviceIds(char *buffer, int size)
{
    int at = 0;
    for (int i = 0; i < DEVICE_COUNT && at < size; i++)
        at += snprintf(buffer + at, size - at, "USB\\VID_%04X&PID_%04X\\%s\n",
                       devices[i].vendor, devices[i].product, devices[i].serial);
    return at;
}
