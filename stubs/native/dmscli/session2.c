/*
 * More of the stand-in for dmscli, the DMS client's API: the current session of a process that holds several
 * (aaApi_SetCurrentSession2 selects the session the next calls go through; 0 is no session).
 */
#include <stdint.h>

static uint64_t g_current_session = 0;

int aaApi_SetCurrentSession2(uint64_t session)
{
    if (!session) return 0;
    g_current_session = session;
    return 1;
}
