/* Stand-in for kernel32's GetCurrentThreadId, with which hooks are set on the calling (UI) thread: the thread's
 * system id; GetCurrentProcessId, with which the Office add-in tells its own application's windows: the process id. */
#define _GNU_SOURCE
#include <stdint.h>
#include <unistd.h>
#include <sys/syscall.h>

uint32_t GetCurrentThreadId(void) { return (uint32_t)syscall(SYS_gettid); }
uint32_t GetCurrentProcessId(void) { return (uint32_t)getpid(); }
