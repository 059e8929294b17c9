/* Stand-in for the Windows kernel32 library: only the two functions that BaseUtility.Time
 * declares, GetTickCount and GetLocalTime. Built as libkernel32.so, which Mono loads for "kernel32". */
#include <stdint.h>
#include <time.h>

/* The layout of BaseUtility.Time.SYSTEMTIME: eight 16-bit fields in this order. */
typedef struct {
    int16_t wYear, wMonth, wDayOfWeek, wDay, wHour, wMinute, wSecond, wMilliseconds;
} SYSTEMTIME;

/* Milliseconds from a monotonic clock, wrapping as a 32-bit integer. */
int32_t GetTickCount(void)
{
    struct timespec now;
    clock_gettime(CLOCK_MONOTONIC, &now);
    return (int32_t)(uint32_t)((uint64_t)now.tv_sec * 1000 + now.tv_nsec / 1000000);
}

/* The local date and time, milliseconds included. */
void GetLocalTime(SYSTEMTIME *st)
{
    struct timespec now;
    struct tm local;
    clock_gettime(CLOCK_REALTIME, &now);
    localtime_r(&now.tv_sec, &local);
    st->wYear = local.tm_year + 1900;
    st->wMonth = local.tm_mon + 1;
    st->wDayOfWeek = local.tm_wday;
    st->wDay = local.tm_mday;
    st->wHour = local.tm_hour;
    st->wMinute = local.tm_min;
    st->wSecond = local.tm_sec;
    st->wMilliseconds = now.tv_nsec / 1000000;
}
