/*
 * Stand-in for dmawin, the DMS client's window library. The client's icon resources cannot be had here:
 * aaApi_GetImageListIcon gives no icon (NULL), and the callers show a blank image in its place; the client's windows,
 * which aaApi_SendNotifyMessage would refresh, are not here either.
 * Only the functions that built code calls.
 */
#include <stddef.h>
#include <stdint.h>

void *aaApi_GetImageListIcon(int imageList, int image)
{
    (void)imageList;
    (void)image;
    return NULL;
}

/* the DMS client's notification of its windows (document list, folder tree) about changed items: the client's
   windows are not here, so there is nothing to refresh */
typedef struct { uint32_t ulCode; int32_t lParentNo, lItemNo, ulParam; uint32_t ulParam2; } AANOTIFY;

int aaApi_SendNotifyMessage(const AANOTIFY *notify)
{
    return notify != NULL;
}
