/* Stand-in for the Windows kernel32.dll functions that FtpNative declares, built as
 * libkernel32.so where Mono finds it. The messages are this stand-in's own words for the error
 * codes that the wininet stand-in sets; any module name stands for that message table. */
#include <errno.h>
#include <string.h>
#include <time.h>

typedef struct { unsigned low, high; } FILETIME;
typedef struct { short year, month, day_of_week, day, hour, minute, second, milliseconds; } SYSTEMTIME;

static const struct { int code; const char *text; } messages[] = {
    { 2, "The local file was not found." },
    { 3, "The local file could not be written at that path." },
    { 6, "The handle is not an open one." },
    { 18, "The listing has no more entries." },
    { 122, "The buffer is too small for the text." },
    { 12001, "No more handles can be opened." },
    { 12003, "The server refused the request." },
    { 12007, "The server name could not be resolved." },
    { 12029, "No connection could be made to the server." },
    { 12030, "The connection to the server was lost." },
};

int FileTimeToSystemTime(const FILETIME *file_time, SYSTEMTIME *system_time)
{
    unsigned long long ticks = (unsigned long long)file_time->high << 32 | file_time->low;
    time_t t = (time_t)(ticks / 10000000ULL) - 11644473600LL;
    struct tm tm;
    gmtime_r(&t, &tm);
    *system_time = (SYSTEMTIME){ tm.tm_year + 1900, tm.tm_mon + 1, tm.tm_wday, tm.tm_mday, tm.tm_hour, tm.tm_min, tm.tm_sec, ticks / 10000 % 1000 };
    return 1;
}

int LoadLibraryExA(const char *name, int file, int flags) { return 1; }

int FreeLibrary(int module) { return 1; }

int FormatMessageA(int flags, int source, int id, int language, char *buffer, int size, int arguments)
{
    for (unsigned i = 0; i < sizeof messages / sizeof *messages; i++)
        if (messages[i].code == id) {
            int n = strlen(messages[i].text);
            if (n >= size) return errno = 122, 0;
            memcpy(buffer, messages[i].text, n + 1);
            return n;
        }
    errno = 317; /* ERROR_MR_MID_NOT_FOUND */
    return 0;
}
