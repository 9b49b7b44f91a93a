/*
 * Stand-in for the board's USB driver (fbusb.dll), which is a Windows DLL that can't be had here.
 * It is no device: it keeps the board's pin bits, and its transfer calls answer that no device is
 * attached, as the driver does without one. The pins' first state comes from the environment
 * variable FBUSB_PINS (a number such as 5 or 0x0A; 0 when unset).
 */
#include <stdint.h>
#include <stdlib.h>

#define FB_OK 0
#define FB_DEVICE_NOT_FOUND 2

static int pins_read;
static uint8_t pins;

static uint8_t *board_pins(void)
{
    if (!pins_read) {
        const char *start = getenv("FBUSB_PINS");
        pins = start ? (uint8_t)strtol(start, NULL, 0) : 0;
        pins_read = 1;
    }
    return &pins;
}

int FB_Open(void **handle)
{
    *handle = board_pins();
    return FB_OK;
}

int FB_Close(void *handle)
{
    (void)handle;
    return FB_OK;
}

int FB_USB_Send(void *handle, const uint8_t *buffer, uint32_t count, uint32_t *bytes_sent, void *overlapped)
{
    (void)handle; (void)buffer; (void)count; (void)overlapped;
    *bytes_sent = 0;
    return FB_DEVICE_NOT_FOUND;
}

int FB_GetStatus(void *handle, uint32_t *rx_bytes, uint32_t *tx_bytes)
{
    (void)handle;
    *rx_bytes = 0;
    *tx_bytes = 0;
    return FB_DEVICE_NOT_FOUND;
}

int FB_USB_Recv(void *handle, uint8_t *buffer, uint32_t count, uint32_t *bytes_read, void *overlapped)
{
    (void)handle; (void)buffer; (void)count; (void)overlapped;
    *bytes_read = 0;
    return FB_DEVICE_NOT_FOUND;
}

/* ReadPins and DLLReadFromBoard: the pins as they stand. */
int FB_ReadPins(void *handle, uint8_t *state)
{
    (void)handle;
    *state = *board_pins();
    return FB_OK;
}

/* WritePins and DLLWriteToBoard: the bits in mask take the given value's bits. */
int FB_WritePins(void *handle, int32_t mask, int32_t value)
{
    uint8_t *state = board_pins();
    (void)handle;
    *state = (uint8_t)((*state & ~mask) | (value & mask));
    return FB_OK;
}
