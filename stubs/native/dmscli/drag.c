/*
 * Stand-in for more of dmscli, the DMS client's document API: the documents that the client's document list drags.
 * The client keeps them while the drag runs, so that a window of a plug-in that the drag enters (the design-map
 * designer pane's maps) can ask what is dragged. aaApi_DragDocuments is the list's side: it sets them as a drag
 * starts and none as it ends (the example host, which plays the list, calls it); aaApi_GetDraggedDocuments is what
 * the plug-in calls. Only the functions that built code calls.
 */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

#include "datasource.h"

typedef int BOOL;
typedef struct { int lProjectId; int lDocumentId; } AADOC_ITEM;

BOOL aaApi_GetDocumentGUIDsByIds(int count, const AADOC_ITEM *ids, GUID *guids);

static AADOC_ITEM *g_dragged;
static int g_draggedCount;

/* the list drags <count> documents (0: the drag ended) */
BOOL aaApi_DragDocuments(int count, const AADOC_ITEM *items)
{
    free(g_dragged);
    g_dragged = NULL;
    g_draggedCount = 0;
    if (count <= 0 || !items) return 1;
    g_dragged = malloc(count * sizeof *g_dragged);
    if (!g_dragged) return 0;
    memcpy(g_dragged, items, count * sizeof *g_dragged);
    g_draggedCount = count;
    return 1;
}

/* the number of documents dragged; the GUIDs of the first <max> of them in <guids> */
int aaApi_GetDraggedDocuments(int max, GUID *guids)
{
    if (guids && max > 0)
        aaApi_GetDocumentGUIDsByIds(max < g_draggedCount ? max : g_draggedCount, g_dragged, guids);
    return g_draggedCount;
}
