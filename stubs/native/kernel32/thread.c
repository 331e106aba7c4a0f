/* Stand-in for kernel32's GetCurrentThreadId, with which hooks are set on the calling (UI) thread: the thread's
 * system id. */
#define _GNU_SOURCE
#include <stdint.h>
#include <unistd.h>
#include <sys/syscall.h>

uint32_t GetCurrentThreadId(void) { return (uint32_t)syscall(SYS_gettid); }
