/*
 * Stand-in, not the real thing: a small library in place of the Windows DLLs that UsbTransport
 * reaches through DllImport (kernel32.dll, hid.dll, setupapi.dll and user32.dll), with a plain
 * model of an EV2400 adapter behind them. UsbTransport.dll.config points Mono at it; it is not
 * used on Windows. Only the calls that the library makes are here, under their plain names.
 *
 * Two HID interfaces are present: another vendor's device, then the adapter. With
 * EV2400_STUB_UNPLUGGED=1, read at each SetupDiGetClassDevs, only the other device is present.
 * Each output report written to the adapter is one command; its reply waits as an input report.
 */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <unistd.h>

#define INVALID_HANDLE_VALUE (-1)
#define WAIT_OBJECT_0 0
#define WAIT_TIMEOUT 0x102
#define WAIT_FAILED (-1)
#define HIDP_STATUS_SUCCESS 0x00110000
#define DBT_DEVTYP_DEVICEINTERFACE 5
#define MAX_HANDLES 4096
#define REPORT_LENGTH 65
#define QUEUE_LENGTH 64
#define EEPROM_SIZE 8192
#define ADAPTER 1

typedef struct { uint32_t data1; uint16_t data2, data3; uint8_t data4[8]; } GUID;
typedef struct { uintptr_t internal, internal_high; uint32_t offset, offset_high; intptr_t event; } OVERLAPPED;
typedef struct { uint32_t size; uint16_t vendor, product, version; } HIDD_ATTRIBUTES;
typedef struct { uint16_t usage, usage_page, input_length, output_length, feature_length, rest[27]; } HIDP_CAPS;
typedef struct { uint32_t size; GUID class_guid; uint32_t flags; uintptr_t reserved; } SP_DEVICE_INTERFACE_DATA;
typedef struct { uint32_t size, device_type, reserved; GUID class_guid; } DEV_BROADCAST_DEVICEINTERFACE;

static const GUID hid_guid = {0x4D1E55B2, 0xF16F, 0x11CF, {0x88, 0xCB, 0x00, 0x11, 0x11, 0x00, 0x00, 0x30}};

typedef struct {
    const char *path;
    uint16_t vendor, product, version, usage_page, usage, input_length, output_length;
} device;

static const device devices[] = {
    {"\\\\?\\hid#vid_1234&pid_0001#6&1a2b3c&0&0000#{4d1e55b2-f16f-11cf-88cb-001111000030}",
     0x1234, 0x0001, 0x0100, 0x0001, 0x0002, 5, 0},
    {"\\\\?\\hid#vid_0451&pid_5f00#6&4d5e6f&0&0000#{4d1e55b2-f16f-11cf-88cb-001111000030}",
     0x0451, 0x5F00, 0x0100, 0xFF00, 0x0001, REPORT_LENGTH, REPORT_LENGTH},
};
static int present_devices = 2;

enum { FREE, FILE_HANDLE, EVENT_HANDLE };
typedef struct { int kind, device, signaled, manual_reset; intptr_t pending_event; } handle_entry;
static handle_entry handles[MAX_HANDLES];

/* The adapter: its replies waiting to be read, and the state that its commands keep. */
enum { GET_CAPABILITIES, GET_VERSION, SET_BUS_SPEED, SET_PULL_UPS, EEPROM_WRITE, EEPROM_READ,
       ENABLE_DISABLE_PEC, BOARD_TEST, BOARD_COMMANDS };
enum { I2C_WRITE = 32, I2C_READ, SEND_BYTE, WRITE_BYTE, WRITE_WORD, BLOCK_WRITE, RECEIVE_BYTE, READ_BYTE,
       READ_WORD, BLOCK_READ, GPIO_WRITE, GPIO_READ, SPI_WRITE_READ, DQ_WRITE, DQ_READ, UART_WRITE, UART_READ };
static const uint8_t adapter_id = 1, firmware_version[3] = {2, 1, 7};
typedef struct { uint8_t bytes[256]; int count; } byte_queue;
/* Behind it: a target at each I2C/SMBus address from 0x08 to 0x77, each a register file with a
 * pointer and a block per command; an 8-pin GPIO latch; SPI with MISO looped to MOSI; and the DQ
 * and UART lines, each a loopback queue. */
static struct {
    uint8_t replies[QUEUE_LENGTH][REPORT_LENGTH];
    int first, count;
    uint8_t bus_speed, pull_ups[3], pec_enabled, eeprom[EEPROM_SIZE];
    uint8_t registers[128][256], pointer[128], blocks[128][256][240], block_length[128][256], gpio_latch;
    byte_queue dq, uart;
    uint8_t transfer[3];    /* opcode, address and command of the block transfer under way */
    int remaining;          /* its bytes still to come */
} adapter;

static int new_handle(int kind)
{
    for (int h = 1; h < MAX_HANDLES; h++)
        if (handles[h].kind == FREE) {
            memset(&handles[h], 0, sizeof handles[h]);
            handles[h].kind = kind;
            return h;
        }
    return INVALID_HANDLE_VALUE;
}

static handle_entry *find_handle(intptr_t h, int kind)
{
    return h > 0 && h < MAX_HANDLES && handles[h].kind == kind ? &handles[h] : NULL;
}

static void signal_event(intptr_t event)
{
    handle_entry *e = find_handle(event, EVENT_HANDLE);
    if (e)
        e->signaled = 1;
}

static int answers(int opcode) { return opcode < BOARD_COMMANDS || (opcode >= I2C_WRITE && opcode <= UART_READ); }

/* Both give a non-zero status for a bad length, or for more bytes than the queue has room or holds. */
static int enqueue(byte_queue *queue, const uint8_t *bytes, int length)
{
    if (length < 1 || length > 60 || queue->count + length > (int)sizeof queue->bytes)
        return 1;
    memcpy(queue->bytes + queue->count, bytes, length);
    queue->count += length;
    return 0;
}

static int dequeue(byte_queue *queue, uint8_t *bytes, int length)
{
    if (length < 1 || length > 60 || length > queue->count)
        return 1;
    memcpy(bytes, queue->bytes, length);
    queue->count -= length;
    memmove(queue->bytes, queue->bytes + length, queue->count);
    return 0;
}

/* Carries out one command; rx is the reply as EV2400 reads it, with rx[1] its status. */
static int answer(const uint8_t *command, uint8_t *rx)
{
    int address = command[1] << 8 | command[2], length = command[3];
    int in_range = length >= 1 && length <= 60 && address + length <= EEPROM_SIZE;
    int target = command[1] & 0x7F, acknowledges = command[1] >= 0x08 && command[1] <= 0x77;
    uint8_t *registers = adapter.registers[target], *pointer = &adapter.pointer[target];
    uint8_t *block = adapter.blocks[target][command[2]], *block_length = &adapter.block_length[target][command[2]];
    int continues = adapter.remaining > 0 && memcmp(adapter.transfer, command, 3) == 0, chunk;

    if (!answers(command[0]))
        return 0;
    rx[0] = command[0] + 128;
    memcpy(adapter.transfer, command, 3);
    if (!continues)
        adapter.remaining = 0;
    if (command[0] >= I2C_WRITE && command[0] <= BLOCK_READ && !acknowledges) {
        rx[1] = 1;
        return 1;
    }
    switch (command[0]) {
    case GET_CAPABILITIES:
        rx[1] = adapter_id;
        for (int opcode = 0; opcode < 128; opcode++)
            if (answers(opcode))
                rx[2 + opcode / 8] |= 1 << opcode % 8;
        break;
    case GET_VERSION:
        memcpy(rx + 1, firmware_version, 3);
        break;
    case SET_BUS_SPEED:
        adapter.bus_speed = command[1];
        break;
    case SET_PULL_UPS:
        memcpy(adapter.pull_ups, command + 1, 3);
        break;
    case EEPROM_WRITE:
        if (in_range)
            memcpy(adapter.eeprom + address, command + 4, length);
        rx[1] = !in_range;
        break;
    case EEPROM_READ:
        if (in_range)
            memcpy(rx + 2, adapter.eeprom + address, length);
        rx[1] = !in_range;
        break;
    case ENABLE_DISABLE_PEC:
        adapter.pec_enabled = command[1];
        break;
    case BOARD_TEST:
        break;
    case I2C_WRITE:
        rx[1] = command[2] < 1 || command[2] > 60;
        *pointer = command[3];
        for (int i = 1; i < command[2] && !rx[1]; i++)
            registers[(*pointer)++] = command[3 + i];
        break;
    case I2C_READ:
        rx[1] = command[2] > 60 || command[3] < 1 || command[3] > 60;
        if (command[2] > 0)
            *pointer = command[4];
        for (int i = 0; i < command[3] && !rx[1]; i++)
            rx[2 + i] = registers[(*pointer)++];
        break;
    case SEND_BYTE:
        *pointer = command[2];
        break;
    case WRITE_BYTE:
        registers[command[2]] = command[3];
        break;
    case WRITE_WORD:
        registers[command[2]] = command[3];
        registers[(uint8_t)(command[2] + 1)] = command[4];
        break;
    case RECEIVE_BYTE:
        rx[2] = registers[*pointer];
        break;
    case READ_BYTE:
        rx[2] = registers[command[2]];
        break;
    case READ_WORD:
        rx[2] = registers[command[2]];
        rx[3] = registers[(uint8_t)(command[2] + 1)];
        break;
    /* Byte 3 holds the bytes still outstanding; a count that does not follow on starts a new block. */
    case BLOCK_WRITE:
        if (!continues || command[3] != adapter.remaining) {
            rx[1] = command[3] < 1 || command[3] > 240;
            *block_length = rx[1] ? *block_length : command[3];
            adapter.remaining = rx[1] ? 0 : command[3];
        }
        chunk = adapter.remaining < 60 ? adapter.remaining : 60;
        memcpy(block + *block_length - adapter.remaining, command + 4, chunk);
        adapter.remaining -= chunk;
        break;
    /* The first reply gives the block's length, each follow-up the count of its own bytes. */
    case BLOCK_READ:
        if (!continues)
            adapter.remaining = *block_length;
        chunk = adapter.remaining < 60 ? adapter.remaining : 60;
        rx[2] = continues ? chunk : *block_length;
        memcpy(rx + 3, block + *block_length - adapter.remaining, chunk);
        adapter.remaining -= chunk;
        break;
    case GPIO_WRITE:
        adapter.gpio_latch = (adapter.gpio_latch & ~command[1]) | (command[2] & command[1]);
        break;
    case GPIO_READ:
        rx[2] = adapter.gpio_latch;
        break;
    case SPI_WRITE_READ:
        rx[1] = command[2] < 1 || command[2] > 60;
        memcpy(rx + 2, command + 2, rx[1] ? 0 : command[2] + 1);
        break;
    case DQ_WRITE:
        rx[1] = enqueue(&adapter.dq, command + 3, command[2]);
        break;
    case DQ_READ:
        rx[2] = command[2];
        rx[1] = dequeue(&adapter.dq, rx + 3, command[2]);
        break;
    case UART_WRITE:
        rx[1] = enqueue(&adapter.uart, command + 2, command[1]);
        break;
    case UART_READ:
        rx[1] = dequeue(&adapter.uart, rx + 2, command[1]);
        break;
    }
    return 1;
}

/* kernel32 */

int CreateFile(const char *path, int access, int share, void *security, int disposition, int flags, int template_file)
{
    for (int d = 0; path && d < present_devices; d++)
        if (strcasecmp(path, devices[d].path) == 0) {
            int h = new_handle(FILE_HANDLE);
            if (h != INVALID_HANDLE_VALUE)
                handles[h].device = d;
            return h;
        }
    return INVALID_HANDLE_VALUE;
}

int CloseHandle(int h)
{
    if (!find_handle(h, FILE_HANDLE) && !find_handle(h, EVENT_HANDLE))
        return 0;
    handles[h].kind = FREE;
    return 1;
}

intptr_t CreateEvent(void *security, int manual_reset, int initial_state, const char *name)
{
    int h = new_handle(EVENT_HANDLE);
    if (h == INVALID_HANDLE_VALUE)
        return 0;
    handles[h].manual_reset = manual_reset;
    handles[h].signaled = initial_state;
    return h;
}

/* Nothing here runs on its own, so an event that is not set yet is never set: wait out the time. */
int WaitForSingleObject(intptr_t h, int milliseconds)
{
    handle_entry *e = find_handle(h, EVENT_HANDLE);
    if (!e)
        return WAIT_FAILED;
    if (!e->signaled) {
        usleep(milliseconds * 1000);
        return WAIT_TIMEOUT;
    }
    e->signaled = e->manual_reset;
    return WAIT_OBJECT_0;
}

int WriteFile(int h, const uint8_t *buffer, int length, int *written, void *overlapped)
{
    handle_entry *e = find_handle(h, FILE_HANDLE);
    if (!e || devices[e->device].output_length == 0 || length != devices[e->device].output_length)
        return 0;
    if (e->device == ADAPTER && adapter.count < QUEUE_LENGTH) {
        uint8_t *reply = adapter.replies[(adapter.first + adapter.count) % QUEUE_LENGTH];
        memset(reply, 0, REPORT_LENGTH);
        if (answer(buffer + 1, reply + 1))
            adapter.count++;
    }
    if (written)
        *written = length;
    return 1;
}

/* An overlapped read with no reply waiting stays pending until CancelIo. */
int ReadFile(int h, uint8_t *buffer, int length, int *read, OVERLAPPED *overlapped)
{
    handle_entry *e = find_handle(h, FILE_HANDLE);
    if (!e || length < devices[e->device].input_length)
        return 0;
    if (e->device != ADAPTER || adapter.count == 0) {
        if (overlapped)
            e->pending_event = overlapped->event;
        return 0;
    }
    memcpy(buffer, adapter.replies[adapter.first], REPORT_LENGTH);
    adapter.first = (adapter.first + 1) % QUEUE_LENGTH;
    adapter.count--;
    if (read)
        *read = REPORT_LENGTH;
    if (overlapped)
        signal_event(overlapped->event);
    return 1;
}

int CancelIo(int h)
{
    handle_entry *e = find_handle(h, FILE_HANDLE);
    if (!e)
        return 0;
    signal_event(e->pending_event);
    e->pending_event = 0;
    return 1;
}

/* hid.dll */

void HidD_GetHidGuid(GUID *guid) { *guid = hid_guid; }

int HidD_GetAttributes(int h, HIDD_ATTRIBUTES *attributes)
{
    handle_entry *e = find_handle(h, FILE_HANDLE);
    if (!e)
        return 0;
    attributes->vendor = devices[e->device].vendor;
    attributes->product = devices[e->device].product;
    attributes->version = devices[e->device].version;
    return 1;
}

int HidD_GetPreparsedData(int h, const device **preparsed)
{
    handle_entry *e = find_handle(h, FILE_HANDLE);
    if (!e)
        return 0;
    *preparsed = &devices[e->device];
    return 1;
}

int HidP_GetCaps(const device *preparsed, HIDP_CAPS *caps)
{
    memset(caps, 0, sizeof *caps);
    caps->usage = preparsed->usage;
    caps->usage_page = preparsed->usage_page;
    caps->input_length = preparsed->input_length;
    caps->output_length = preparsed->output_length;
    return HIDP_STATUS_SUCCESS;
}

int HidD_FreePreparsedData(const device *preparsed) { return preparsed != NULL; }

int HidD_SetNumInputBuffers(int h, int count) { return find_handle(h, FILE_HANDLE) && count >= 2; }

int HidD_FlushQueue(int h)
{
    handle_entry *e = find_handle(h, FILE_HANDLE);
    if (!e)
        return 0;
    if (e->device == ADAPTER)
        adapter.count = 0;
    return 1;
}

/* setupapi.dll: a device information set is the number of interfaces present when it was made. */

intptr_t SetupDiGetClassDevs(const GUID *class_guid, void *enumerator, void *parent, int flags)
{
    const char *unplugged = getenv("EV2400_STUB_UNPLUGGED");
    int *set = malloc(sizeof *set);
    present_devices = unplugged && strcmp(unplugged, "1") == 0 ? ADAPTER : ADAPTER + 1;
    *set = memcmp(class_guid, &hid_guid, sizeof hid_guid) == 0 ? present_devices : 0;
    return (intptr_t)set;
}

int SetupDiEnumDeviceInterfaces(const int *set, void *device_info, const GUID *class_guid, int index, SP_DEVICE_INTERFACE_DATA *data)
{
    if (index < 0 || index >= *set)
        return 0;
    data->class_guid = *class_guid;
    data->flags = 1;
    data->reserved = index;
    return 1;
}

int SetupDiGetDeviceInterfaceDetail(const int *set, const SP_DEVICE_INTERFACE_DATA *data, uint8_t *detail, int size, int *required, void *device_info)
{
    const char *path = devices[data->reserved].path;
    int needed = 4 + (int)strlen(path) + 1;
    if (required)
        *required = needed;
    if (!detail || size < needed)
        return 0;
    strcpy((char *)detail + 4, path);
    return 1;
}

int SetupDiDestroyDeviceInfoList(int *set)
{
    free(set);
    return 1;
}

/* user32.dll */

intptr_t RegisterDeviceNotification(void *recipient, const DEV_BROADCAST_DEVICEINTERFACE *filter, int flags)
{
    static intptr_t notifications;
    if (!recipient || !filter || filter->device_type != DBT_DEVTYP_DEVICEINTERFACE)
        return 0;
    return ++notifications;
}
