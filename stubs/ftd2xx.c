/* A stand-in for FTDI's FTD2XX.DLL driver with one step-attenuator board attached, for running
 * the program and its tests without the driver or the board. It holds only the calls that
 * src/FTD2XX.vb declares.
 *   FTD2XX_STUB_DESCRIPTION  the board's description; "FT232R USB UART" when unset or empty, and
 *                            "none" attaches no board at all.
 *   FTD2XX_STUB_LOG          a file that each write, bit-mode and RTS call is appended to, one
 *                            line a call with its bytes in hex. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define FT_OK 0
#define FT_INVALID_HANDLE 1
#define FT_DEVICE_NOT_FOUND 2
#define FT_LIST_NUMBER_ONLY 0x80000000u
#define FT_LIST_BY_INDEX 0x40000000u
#define FT_OPEN_BY_DESCRIPTION 2u
#define BOARD_HANDLE ((void *)0x5a5a)

static int is_open;

static const char *description(void)
{
    const char *d = getenv("FTD2XX_STUB_DESCRIPTION");
    return d && *d ? d : "FT232R USB UART";
}

static int attached(void) { return strcmp(description(), "none") != 0; }

static int check(void *handle) { return handle == BOARD_HANDLE && is_open ? FT_OK : FT_INVALID_HANDLE; }

static void log_call(const char *call, const unsigned char *bytes, unsigned int count)
{
    const char *path = getenv("FTD2XX_STUB_LOG");
    FILE *f;
    if (!path || !(f = fopen(path, "a"))) return;
    fputs(call, f);
    for (unsigned int i = 0; i < count; i++) fprintf(f, " %02X", bytes[i]);
    fputc('\n', f);
    fclose(f);
}

int FT_ListDevices(void *arg1, void *arg2, unsigned int flags)
{
    if (flags & FT_LIST_NUMBER_ONLY) {
        *(unsigned int *)arg1 = attached();
        return FT_OK;
    }
    if (!(flags & FT_LIST_BY_INDEX) || (unsigned int)(uintptr_t)arg1 != 0 || !attached())
        return FT_DEVICE_NOT_FOUND;
    strcpy((char *)arg2, (flags & FT_OPEN_BY_DESCRIPTION) ? description() : "FTSTUB01");
    return FT_OK;
}

int FT_OpenEx(void *arg1, unsigned int flags, void **handle)
{
    if (flags != FT_OPEN_BY_DESCRIPTION || !attached() || strcmp((char *)arg1, description()) != 0)
        return FT_DEVICE_NOT_FOUND;
    is_open = 1;
    *handle = BOARD_HANDLE;
    return FT_OK;
}

int FT_Close(void *handle)
{
    int status = check(handle);
    if (status == FT_OK) is_open = 0;
    return status;
}

int FT_Purge(void *handle, unsigned int mask) { return check(handle); }

/* The board takes every byte at once, so both queues are always empty. */
int FT_GetStatus(void *handle, unsigned int *rx, unsigned int *tx, unsigned int *events)
{
    *rx = *tx = *events = 0;
    return check(handle);
}

int FT_SetRts(void *handle)
{
    int status = check(handle);
    if (status == FT_OK) log_call("SETRTS", NULL, 0);
    return status;
}

int FT_ClrRts(void *handle)
{
    int status = check(handle);
    if (status == FT_OK) log_call("CLRRTS", NULL, 0);
    return status;
}

int FT_Write(void *handle, const unsigned char *buffer, unsigned int count, unsigned int *written)
{
    int status = check(handle);
    *written = 0;
    if (status != FT_OK) return status;
    log_call("WRITE", buffer, count);
    *written = count;
    return FT_OK;
}

int FT_SetBitMode(void *handle, unsigned char mask, unsigned char mode)
{
    unsigned char bytes[2] = {mask, mode};
    int status = check(handle);
    if (status == FT_OK) log_call("BITMODE", bytes, 2);
    return status;
}
