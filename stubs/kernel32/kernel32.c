/*
 * Stand-in for the three kernel32 entry points that solrero.Timers.Win32 declares, for Linux:
 * they answer from the system's monotonic clock, with the high-resolution counter in nanoseconds.
 */
#include <stdint.h>
#include <time.h>

static int64_t now_ns(void)
{
	struct timespec ts;
	clock_gettime(CLOCK_MONOTONIC, &ts);
	return (int64_t)ts.tv_sec * 1000000000 + ts.tv_nsec;
}

int GetTickCount(void)
{
	return (int)(uint32_t)(now_ns() / 1000000);
}

int QueryPerformanceFrequency(int64_t *frequency)
{
	*frequency = 1000000000;
	return 1;
}

int QueryPerformanceCounter(int64_t *count)
{
	*count = now_ns();
	return 1;
}
