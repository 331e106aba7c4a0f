/*
 * Stand-in for dmawin, the DMS client's window library. The client's icon resources cannot be had here:
 * aaApi_GetImageListIcon gives no icon (NULL), and the callers show a blank image in its place.
 * Only the functions that built code calls.
 */
#include <stddef.h>

void *aaApi_GetImageListIcon(int imageList, int image)
{
    (void)imageList;
    (void)image;
    return NULL;
}
