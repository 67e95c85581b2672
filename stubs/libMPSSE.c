/*
 * Stand-in for FTDI's libMPSSE and the FTDI MPSSE devices behind it. It is not FTDI's library:
 * it is built on Linux for the tests (gcc -shared -fPIC -o libMPSSE.so libMPSSE.c) and has only
 * the entry points that Raltarex calls. What the devices do is done here for real:
 * - MPSSE_STUB_CHANNELS channels (default 2); the DEVICE_OPENED flag is set while one is open.
 * - SPI: each channel's slave keeps what it is sent; a read takes the oldest byte kept, and
 *   0xFF (MISO idles high) once nothing is left. The slave starts empty when the channel opens.
 * - I2C: slaves answer at the 7-bit addresses in MPSSE_STUB_I2C (hex, comma separated, default
 *   50,68), each with 256 bytes of memory and a register pointer: a write sets the pointer from
 *   its first byte and stores the rest there, a read returns bytes from the pointer on. Any other
 *   address gives FT_DEVICE_NOT_FOUND.
 * - GPIO: the direction and value last written are kept, and read back as they were written.
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

typedef uint32_t FT_STATUS;
typedef void *FT_HANDLE;

enum { FT_OK = 0, FT_INVALID_HANDLE = 1, FT_DEVICE_NOT_FOUND = 2, FT_DEVICE_NOT_OPENED = 3,
       FT_INVALID_PARAMETER = 6 };
enum { DEVICE_OPENED = 1, DEVICE_HIGHSPEED = 2 };

typedef struct {
    uint32_t Flags, Type, ID, LocId;
    char SerialNumber[16];
    char Description[64];
    FT_HANDLE ftHandle;
} FT_DEVICE_LIST_INFO_NODE;

typedef struct {
    uint32_t ClockRate;
    uint8_t LatencyTimer;
    uint32_t configOptions, Pin;
    uint16_t reserved;
} SpiChannelConfig;

typedef struct {
    uint32_t ClockRate;
    uint8_t LatencyTimer;
    uint32_t Options;
} I2cChannelConfig;

#define MAX_CHANNELS 16
#define MAX_SLAVES 16
#define SPI_KEPT (256 * 1024)

typedef struct {
    uint32_t address;
    uint8_t memory[256];
    uint8_t pointer;
} I2cSlave;

typedef struct {
    int open;
    uint8_t spi[SPI_KEPT];
    size_t first, count;
    I2cSlave slaves[MAX_SLAVES];
    int slaveCount;
    uint8_t gpioDirection, gpioValue;
} Channel;

static Channel channels[MAX_CHANNELS];

static uint32_t channel_count(void)
{
    const char *text = getenv("MPSSE_STUB_CHANNELS");
    long n = text ? strtol(text, NULL, 10) : 2;
    return n < 0 ? 0 : n > MAX_CHANNELS ? MAX_CHANNELS : (uint32_t)n;
}

/* A handle is the channel's index plus one; it is valid only while that channel is open. */
static Channel *channel_of(FT_HANDLE handle)
{
    uintptr_t index = (uintptr_t)handle - 1;
    if (handle == NULL || index >= channel_count() || !channels[index].open)
        return NULL;
    return &channels[index];
}

static I2cSlave *slave_at(Channel *channel, uint32_t address)
{
    for (int i = 0; i < channel->slaveCount; i++)
        if (channel->slaves[i].address == address)
            return &channel->slaves[i];
    return NULL;
}

static FT_STATUS get_num_channels(uint32_t *count)
{
    if (count == NULL)
        return FT_INVALID_PARAMETER;
    *count = channel_count();
    return FT_OK;
}

static FT_STATUS get_channel_info(uint32_t index, FT_DEVICE_LIST_INFO_NODE *info)
{
    if (info == NULL)
        return FT_INVALID_PARAMETER;
    if (index >= channel_count())
        return FT_DEVICE_NOT_FOUND;
    memset(info, 0, sizeof *info);
    info->Flags = DEVICE_HIGHSPEED | (channels[index].open ? DEVICE_OPENED : 0);
    info->Type = 6; /* FT2232H */
    info->ID = 0x04036010;
    info->LocId = 0x100 + index;
    snprintf(info->SerialNumber, sizeof info->SerialNumber, "STUB%04u", index);
    snprintf(info->Description, sizeof info->Description, "MPSSE stand-in channel %u", index);
    info->ftHandle = channels[index].open ? (FT_HANDLE)(uintptr_t)(index + 1) : NULL;
    return FT_OK;
}

/* Opening resets the slaves behind the channel: the SPI slave keeps nothing and every I2C
 * slave's memory and pointer are zero. */
static FT_STATUS open_channel(uint32_t index, FT_HANDLE *handle)
{
    if (handle == NULL)
        return FT_INVALID_PARAMETER;
    if (index >= channel_count())
        return FT_DEVICE_NOT_FOUND;
    Channel *channel = &channels[index];
    if (channel->open)
        return FT_DEVICE_NOT_OPENED;
    memset(channel, 0, sizeof *channel);
    const char *list = getenv("MPSSE_STUB_I2C");
    char *next;
    for (const char *p = list ? list : "50,68"; *p && channel->slaveCount < MAX_SLAVES; p = next) {
        unsigned long address = strtoul(p, &next, 16);
        if (next == p)
            break;
        channel->slaves[channel->slaveCount++].address = (uint32_t)address;
        if (*next == ',')
            next++;
    }
    channel->open = 1;
    *handle = (FT_HANDLE)(uintptr_t)(index + 1);
    return FT_OK;
}

static FT_STATUS close_channel(FT_HANDLE handle)
{
    Channel *channel = channel_of(handle);
    if (channel == NULL)
        return FT_INVALID_HANDLE;
    channel->open = 0;
    return FT_OK;
}

void Init_libMPSSE(void)
{
    /* The channels are static data; there is nothing to set up. */
}

void Cleanup_libMPSSE(void)
{
    for (int i = 0; i < MAX_CHANNELS; i++)
        channels[i].open = 0;
}

FT_STATUS SPI_GetNumChannels(uint32_t *count) { return get_num_channels(count); }
FT_STATUS I2C_GetNumChannels(uint32_t *count) { return get_num_channels(count); }
FT_STATUS SPI_GetChannelInfo(uint32_t index, FT_DEVICE_LIST_INFO_NODE *info) { return get_channel_info(index, info); }
FT_STATUS I2C_GetChannelInfo(uint32_t index, FT_DEVICE_LIST_INFO_NODE *info) { return get_channel_info(index, info); }
FT_STATUS SPI_OpenChannel(uint32_t index, FT_HANDLE *handle) { return open_channel(index, handle); }
FT_STATUS I2C_OpenChannel(uint32_t index, FT_HANDLE *handle) { return open_channel(index, handle); }
FT_STATUS SPI_CloseChannel(FT_HANDLE handle) { return close_channel(handle); }
FT_STATUS I2C_CloseChannel(FT_HANDLE handle) { return close_channel(handle); }

FT_STATUS SPI_InitChannel(FT_HANDLE handle, SpiChannelConfig *config)
{
    if (channel_of(handle) == NULL)
        return FT_INVALID_HANDLE;
    return config == NULL ? FT_INVALID_PARAMETER : FT_OK;
}

FT_STATUS I2C_InitChannel(FT_HANDLE handle, I2cChannelConfig *config)
{
    if (channel_of(handle) == NULL)
        return FT_INVALID_HANDLE;
    return config == NULL ? FT_INVALID_PARAMETER : FT_OK;
}

FT_STATUS SPI_Write(FT_HANDLE handle, uint8_t *buffer, uint32_t size, uint32_t *transferred, uint32_t options)
{
    Channel *channel = channel_of(handle);
    (void)options;
    if (channel == NULL)
        return FT_INVALID_HANDLE;
    if ((buffer == NULL && size > 0) || transferred == NULL)
        return FT_INVALID_PARAMETER;
    for (uint32_t i = 0; i < size; i++)
        if (channel->count < SPI_KEPT)
            channel->spi[(channel->first + channel->count++) % SPI_KEPT] = buffer[i];
    *transferred = size;
    return FT_OK;
}

FT_STATUS SPI_Read(FT_HANDLE handle, uint8_t *buffer, uint32_t size, uint32_t *transferred, uint32_t options)
{
    Channel *channel = channel_of(handle);
    (void)options;
    if (channel == NULL)
        return FT_INVALID_HANDLE;
    if ((buffer == NULL && size > 0) || transferred == NULL)
        return FT_INVALID_PARAMETER;
    for (uint32_t i = 0; i < size; i++) {
        if (channel->count == 0) {
            buffer[i] = 0xFF;
            continue;
        }
        buffer[i] = channel->spi[channel->first];
        channel->first = (channel->first + 1) % SPI_KEPT;
        channel->count--;
    }
    *transferred = size;
    return FT_OK;
}

FT_STATUS I2C_DeviceWrite(FT_HANDLE handle, uint32_t address, uint32_t size, uint8_t *buffer, uint32_t *transferred, uint32_t options)
{
    Channel *channel = channel_of(handle);
    (void)options;
    if (channel == NULL)
        return FT_INVALID_HANDLE;
    if ((buffer == NULL && size > 0) || transferred == NULL)
        return FT_INVALID_PARAMETER;
    *transferred = 0;
    I2cSlave *slave = slave_at(channel, address);
    if (slave == NULL)
        return FT_DEVICE_NOT_FOUND;
    if (size > 0)
        slave->pointer = buffer[0];
    for (uint32_t i = 1; i < size; i++)
        slave->memory[slave->pointer++] = buffer[i];
    *transferred = size;
    return FT_OK;
}

FT_STATUS I2C_DeviceRead(FT_HANDLE handle, uint32_t address, uint32_t size, uint8_t *buffer, uint32_t *transferred, uint32_t options)
{
    Channel *channel = channel_of(handle);
    (void)options;
    if (channel == NULL)
        return FT_INVALID_HANDLE;
    if ((buffer == NULL && size > 0) || transferred == NULL)
        return FT_INVALID_PARAMETER;
    *transferred = 0;
    I2cSlave *slave = slave_at(channel, address);
    if (slave == NULL)
        return FT_DEVICE_NOT_FOUND;
    for (uint32_t i = 0; i < size; i++)
        buffer[i] = slave->memory[slave->pointer++];
    *transferred = size;
    return FT_OK;
}

FT_STATUS FT_WriteGPIO(FT_HANDLE handle, uint8_t direction, uint8_t value)
{
    Channel *channel = channel_of(handle);
    if (channel == NULL)
        return FT_INVALID_HANDLE;
    channel->gpioDirection = direction;
    channel->gpioValue = value;
    return FT_OK;
}

FT_STATUS FT_ReadGPIO(FT_HANDLE handle, uint8_t *value)
{
    Channel *channel = channel_of(handle);
    if (channel == NULL)
        return FT_INVALID_HANDLE;
    if (value == NULL)
        return FT_INVALID_PARAMETER;
    *value = channel->gpioValue;
    return FT_OK;
}
