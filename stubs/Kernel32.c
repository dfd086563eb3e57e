/* Stand-in for the two Kernel32 calls that GameEngineKernel imports
   (QueryPerformanceCounter / QueryPerformanceFrequency): a monotonic clock in
   nanoseconds. Built by gcc into libKernel32.so beside the executables. */
#include <stdint.h>
#include <time.h>

int QueryPerformanceCounter(int64_t *count)
{
	struct timespec ts;
	if (!count || clock_gettime(CLOCK_MONOTONIC, &ts) != 0) return 0;
	*count = (int64_t)ts.tv_sec * 1000000000LL + ts.tv_nsec;
	return 1;
}

int QueryPerformanceFrequency(int64_t *frequency)
{
	if (!frequency) return 0;
	*frequency = 1000000000LL;
	return 1;
}
