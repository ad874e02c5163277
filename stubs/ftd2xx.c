/* Stand-in for FTDI's D2XX driver (libftd2xx.so, FTD2XX.DLL on Windows), its one USB device and
 * the board behind it, whose bootloader answers what frmProgrammer sends. Only the calls that
 * src/FTD2XX.vb declares, with C types that match those declarations.
 * Environment, read at each call: FTDI_STUB_UNPLUGGED (no device found), FTDI_STUB_HELD (another
 * program holds the device: FT_OpenEx fails), FTDI_STUB_SILENT (the board answers nothing),
 * FTDI_STUB_FLASH (the file to which the end frame writes the board's new flash), FTDI_STUB_FAIL_
 * and a call's name, such as FTDI_STUB_FAIL_FT_SetBitMode (the driver rejects that call on an open
 * device).
 * Build: gcc -shared -fPIC -o libftd2xx.so ftd2xx.c */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

enum { FT_OK, FT_INVALID_HANDLE, FT_DEVICE_NOT_FOUND, FT_DEVICE_NOT_OPENED, FT_IO_ERROR, FT_INVALID_PARAMETER = 6 };

static const char *serial = "A5000001", *description = "USB <-> Serial";
static int opened, in_reset, bootloader;
static unsigned char rx[64], in[4 + 65535 + 2], flash[65535];
static unsigned rx_len, in_len, flash_len, expected_len;

static int env(const char *name) { return getenv(name) && *getenv(name); }
static int valid(void *h) { return h == (void *)&opened && opened; }
static int fails(const char *call) {
    char name[64];
    snprintf(name, sizeof name, "FTDI_STUB_FAIL_%s", call);
    return env(name);
}
#define CHECK(h) if (!valid(h)) return FT_INVALID_HANDLE; if (fails(__func__)) return FT_IO_ERROR

static unsigned sum(const unsigned char *b, unsigned n) {
    unsigned s = 0;
    for (unsigned i = 0; i < n; i++) s += b[i];
    return s & 0xFFFF;
}

static void answer(const unsigned char *b, unsigned n) {
    if (rx_len + n <= sizeof rx) { memcpy(rx + rx_len, b, n); rx_len += n; }
}

/* An answer frame: AA, type, 16-bit length, payload, 16-bit sum of all bytes after AA. */
static void answer_frame(unsigned char type, const unsigned char *payload, unsigned n) {
    unsigned char f[16] = { 0xAA, type, n >> 8, n & 0xFF };
    memcpy(f + 4, payload, n);
    unsigned s = sum(f + 1, 3 + n);
    f[4 + n] = s >> 8;
    f[5 + n] = s & 0xFF;
    answer(f, 6 + n);
}

/* A frame with a good sum: the length frame (01) gives the file's length in bytes 10 and 11 and is
 * answered with status 0; the data frame (03), whose length must be that plus 4, is answered (04)
 * with the file's length, the sum of its bytes and status 0; the end frame (05) writes the new
 * flash and leaves the bootloader. */
static void frame(unsigned len) {
    unsigned end = 3 + len;
    if (sum(in + 1, end) != (unsigned)(in[end + 1] << 8 | in[end + 2])) return;
    if (in[1] == 0x01 && len >= 8) {
        expected_len = in[10] << 8 | in[11];
        answer_frame(0x01, (unsigned char[]){ 0 }, 1);
    } else if (in[1] == 0x03 && len >= 4 && len - 4 == expected_len) {
        flash_len = len - 4;
        memcpy(flash, in + 8, flash_len);
        unsigned s = sum(flash, flash_len);
        answer_frame(0x04, (unsigned char[]){ flash_len >> 8, flash_len & 0xFF, s >> 8, s & 0xFF, 0 }, 5);
    } else if (in[1] == 0x05) {
        const char *path = getenv("FTDI_STUB_FLASH");
        FILE *f = path ? fopen(path, "wb") : NULL;
        if (f) { fwrite(flash, 1, flash_len, f); fclose(f); }
        bootloader = 0;
    }
}

static void board(unsigned char b) {
    if (!bootloader || env("FTDI_STUB_SILENT")) return;
    if (in_len == 0 && b == 0xB5) { answer((unsigned char[]){ 0x5B }, 1); return; }
    if (in_len == 0 && b != 0xCC && b != 0xAA) return;
    in[in_len++] = b;
    if (in[0] == 0xCC) {
        if (in_len == 2) { answer((unsigned char[]){ 0x5B, in[1] }, 2); in_len = 0; }
    } else if (in_len >= 4 && in_len == 6u + (in[2] << 8 | in[3])) {
        frame(in_len - 6);
        in_len = 0;
    }
}

/* With 0x80000000 arg1 points to the count; with 0x40000000 it is an index, and arg2 receives the
 * serial (flag 1) or description (flag 2) of that device. */
int FT_ListDevices(void *arg1, char *arg2, int flags) {
    int count = env("FTDI_STUB_UNPLUGGED") ? 0 : 1;
    if (flags & 0x80000000) { *(int *)arg1 = count; return FT_OK; }
    if (!(flags & 0x40000000)) return FT_INVALID_PARAMETER;
    if ((int)(intptr_t)arg1 >= count) return FT_DEVICE_NOT_FOUND;
    if ((flags & 3) == 1) strcpy(arg2, serial);
    else if ((flags & 3) == 2) strcpy(arg2, description);
    else return FT_INVALID_PARAMETER;
    return FT_OK;
}

int FT_OpenEx(char *arg, int flags, void **handle) {
    if (env("FTDI_STUB_UNPLUGGED") || flags != 2 || strcmp(arg, description)) return FT_DEVICE_NOT_FOUND;
    if (opened || env("FTDI_STUB_HELD")) return FT_DEVICE_NOT_OPENED;
    opened = 1;
    *handle = &opened;
    return FT_OK;
}

int FT_Close(void *h) { CHECK(h); opened = 0; return FT_OK; }
int FT_ResetDevice(void *h) { CHECK(h); return FT_OK; }
int FT_SetBaudRate(void *h, int baud) { CHECK(h); return FT_OK; }
int FT_SetDataCharacteristics(void *h, unsigned char bits, unsigned char stop, unsigned char parity) { CHECK(h); return FT_OK; }
int FT_SetFlowControl(void *h, short flow, unsigned char xon, unsigned char xoff) { CHECK(h); return FT_OK; }
int FT_SetRts(void *h) { CHECK(h); return FT_OK; }
int FT_SetDtr(void *h) { CHECK(h); return FT_OK; }

/* Mask 1 empties the receive queue, mask 2 drops what the board has half received. */
int FT_Purge(void *h, int mask) {
    CHECK(h);
    if (mask & 1) rx_len = 0;
    if (mask & 2) in_len = 0;
    return FT_OK;
}

/* CBUS bit bang (mode 0x20): the high nibble of the mask sets the pins driven, the low nibble
 * their levels. CBUS pins 1 and 2 driven low hold the board in reset; driven high again, it restarts
 * into its bootloader. */
int FT_SetBitMode(void *h, unsigned char mask, unsigned char mode) {
    CHECK(h);
    if (mode != 0x20 || (mask & 0x60) != 0x60) return FT_OK;
    if (!(mask & 0x06)) { in_reset = 1; bootloader = 0; in_len = 0; }
    else if (in_reset && (mask & 0x06) == 0x06) { in_reset = 0; bootloader = 1; }
    return FT_OK;
}

int FT_GetQueueStatus(void *h, int *rx_bytes) { CHECK(h); *rx_bytes = rx_len; return FT_OK; }

int FT_Read(void *h, unsigned char *buffer, int to_read, int *got) {
    CHECK(h);
    unsigned n = to_read < (int)rx_len ? (unsigned)to_read : rx_len;
    memcpy(buffer, rx, n);
    memmove(rx, rx + n, rx_len - n);
    rx_len -= n;
    *got = n;
    return FT_OK;
}

int FT_Write(void *h, unsigned char *buffer, int to_write, int *written) {
    CHECK(h);
    for (int i = 0; i < to_write; i++) board(buffer[i]);
    *written = to_write;
    return FT_OK;
}
