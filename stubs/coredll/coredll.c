/* Stand-in for the Windows Mobile device's native library coredll: only the three calls that
   TAutoinstall and belvirexLinks make. The device's OEM string is this stand-in's setting, read
   from the environment variable DEVICE_OEMINFO. */
#include <stdint.h>
#include <stdlib.h>
#include <time.h>

#define SPI_GETOEMINFO 258

void Sleep(int64_t milliseconds)
{
    struct timespec ts = { milliseconds / 1000, (milliseconds % 1000) * 1000000 };
    while (nanosleep(&ts, &ts) != 0) { }
}

/* Writes the OEM string as UTF-16 (one unit per byte of the setting), NUL padded to size bytes. */
int SystemParametersInfo(int action, int size, unsigned char *buffer, int winini)
{
    const char *oem = getenv("DEVICE_OEMINFO");
    if (action != SPI_GETOEMINFO || oem == NULL)
        return 0;
    for (int i = 0; i + 1 < size; i += 2) {
        unsigned char c = *oem ? (unsigned char)*oem++ : 0;
        buffer[i] = c;
        buffer[i + 1] = 0;
    }
    return 1;
}

void *SetCursor(void *cursor)
{
    return NULL;
}
