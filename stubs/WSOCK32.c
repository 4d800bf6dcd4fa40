/* A stand-in, written for this project, for the Windows Sockets library WSOCK32.dll: only
   WSAStartup and WSACleanup, as Global.vb declares them. Built into libWSOCK32.so, the name
   Mono looks up for Lib "WSOCK32". It opens no socket; it only keeps the start-up count. */
#include <stdio.h>
#include <string.h>

#define HIGHEST_VERSION 0x0202 /* 2.2: low byte major, high byte minor */
#define WSAVERNOTSUPPORTED 10092
#define SOCKET_ERROR (-1)

typedef struct {
    short wVersion, wHighVersion;
    char szDescription[257], szSystemStatus[129];
    short wMaxSockets, wMaxUDPDG;
    int dwVendorInfo;
} WSAData;

static int started;

static int minor_major(int v) { return (v & 0xff) << 8 | (v >> 8 & 0xff); }

int WSAStartup(int wVersionRequired, WSAData *data)
{
    if (minor_major(wVersionRequired) < minor_major(0x0101))
        return WSAVERNOTSUPPORTED;
    int v = minor_major(wVersionRequired) > minor_major(HIGHEST_VERSION) ? HIGHEST_VERSION : wVersionRequired;
    memset(data, 0, sizeof *data);
    data->wVersion = (short)v;
    data->wHighVersion = HIGHEST_VERSION;
    snprintf(data->szDescription, sizeof data->szDescription, "Stand-in Windows Sockets %d.%d", v & 0xff, v >> 8);
    snprintf(data->szSystemStatus, sizeof data->szSystemStatus, "Running, %d start-up(s)", started + 1);
    data->wMaxSockets = 256;
    data->wMaxUDPDG = 65467;
    started++;
    return 0;
}

int WSACleanup(void)
{
    if (started <= 0)
        return SOCKET_ERROR;
    started--;
    return 0;
}
