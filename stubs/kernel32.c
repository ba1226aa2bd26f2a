/* Stand-in for Windows kernel32.dll QueryPerformanceFrequency/QueryPerformanceCounter, as 007
   PerformanceTimer declares them: a monotonic clock counted in nanoseconds. */
#include <time.h>

int QueryPerformanceFrequency(long long *frequency)
{
    *frequency = 1000000000LL;
    return 1;
}

int QueryPerformanceCounter(long long *tick)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    *tick = (long long)ts.tv_sec * 1000000000LL + ts.tv_nsec;
    return 1;
}
