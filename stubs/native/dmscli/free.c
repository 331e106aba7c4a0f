/*
 * Stand-in for more of dmscli, the DMS client's document API: aaApi_Free, which the DMS client plug-in (DMPWClient)
 * calls from dmscli for what the API functions hand out (monikers' strings, ODMA ids, project URLs); they come from
 * malloc. Only the function that built code calls.
 */
#include <stdlib.h>

typedef int BOOL;

BOOL aaApi_Free(void *buffer)
{
    free(buffer);
    return 1;
}
