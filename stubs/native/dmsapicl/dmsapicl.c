/*
 * Stand-in for dmsapicl, the DMS client's low-level API library: dmsFree, which frees the blocks that the client's
 * functions hand out (the WCF transport's responses, wcfapicl). Only the functions that built code calls.
 */
#include <stdlib.h>

void dmsFree(void *block)
{
    free(block);
}
