/* Stand-in for the winmm calls that GameEngineKernel and GameLib's
   JoystickDevice import. timeSetEvent starts a thread that calls the callback
   with its user data every uDelay milliseconds (once for a one-shot timer);
   timeKillEvent stops it. No joystick is attached here, so every joystick
   call answers JOYERR_UNPLUGGED. Built by gcc into libwinmm.so beside the
   executables. */
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>
#include <time.h>

#define TIME_PERIODIC 1
#define MAX_TIMERS 64
#define JOYERR_UNPLUGGED 167

typedef void (*TimerProc)(uint32_t id, uint32_t msg, uint32_t user, uint32_t dw1, uint32_t dw2);

struct timer {
	pthread_t thread;
	uint32_t delay;
	uint32_t user;
	uint32_t flags;
	TimerProc proc;
	volatile int alive;
};

static struct timer *timers[MAX_TIMERS + 1];
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

static void *run_timer(void *arg)
{
	struct timer *t = arg;
	uint32_t id = 0, i;
	struct timespec next;
	for (i = 1; i <= MAX_TIMERS; i++) if (timers[i] == t) id = i;
	clock_gettime(CLOCK_MONOTONIC, &next);
	while (t->alive) {
		next.tv_nsec += (long)t->delay * 1000000L;
		while (next.tv_nsec >= 1000000000L) { next.tv_nsec -= 1000000000L; next.tv_sec++; }
		clock_nanosleep(CLOCK_MONOTONIC, TIMER_ABSTIME, &next, NULL);
		if (!t->alive) break;
		t->proc(id, 0, t->user, 0, 0);
		if (!(t->flags & TIME_PERIODIC)) break;
	}
	pthread_mutex_lock(&lock);
	if (timers[id] == t) timers[id] = NULL;
	pthread_mutex_unlock(&lock);
	free(t);
	return NULL;
}

uint32_t timeSetEvent(uint32_t delay, uint32_t resolution, TimerProc proc, uint32_t user, uint32_t flags)
{
	uint32_t id;
	struct timer *t;
	(void)resolution;
	if (!proc) return 0;
	pthread_mutex_lock(&lock);
	for (id = 1; id <= MAX_TIMERS && timers[id]; id++) ;
	if (id > MAX_TIMERS) { pthread_mutex_unlock(&lock); return 0; }
	t = calloc(1, sizeof *t);
	t->delay = delay ? delay : 1;
	t->user = user;
	t->flags = flags;
	t->proc = proc;
	t->alive = 1;
	timers[id] = t;
	if (pthread_create(&t->thread, NULL, run_timer, t) != 0) {
		timers[id] = NULL;
		free(t);
		id = 0;
	} else {
		pthread_detach(t->thread);
	}
	pthread_mutex_unlock(&lock);
	return id;
}

uint32_t timeKillEvent(uint32_t id)
{
	if (id < 1 || id > MAX_TIMERS) return 97; /* MMSYSERR_INVALPARAM */
	pthread_mutex_lock(&lock);
	if (!timers[id]) { pthread_mutex_unlock(&lock); return 97; }
	timers[id]->alive = 0; /* the thread ends at its next wake and frees its block */
	timers[id] = NULL;
	pthread_mutex_unlock(&lock);
	return 0;
}

uint32_t joyGetNumDevs(void) { return 0; }
uint32_t joyGetDevCapsW(uintptr_t id, void *caps, uint32_t size) { (void)id; (void)caps; (void)size; return JOYERR_UNPLUGGED; }
uint32_t joyGetPosEx(uint32_t id, void *info) { (void)id; (void)info; return JOYERR_UNPLUGGED; }
uint32_t joySetCapture(void *hwnd, uint32_t id, uint32_t period, int changed) { (void)hwnd; (void)id; (void)period; (void)changed; return JOYERR_UNPLUGGED; }
uint32_t joyReleaseCapture(uint32_t id) { (void)id; return JOYERR_UNPLUGGED; }
