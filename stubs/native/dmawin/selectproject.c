/*
 * Stand-in for more of dmawin, the DMS client's window library: its project chooser, aaApi_SelectProjectDlg. No
 * window is shown: the chooser answers as a user who accepts the project the caller proposes (projectId above 0);
 * with none proposed it takes the project whose id $DMS_SELECT_PROJECT names (a test names the choice), else the
 * user cancels (-1). Only the function that built code calls.
 */
#include <stdint.h>
#include <stdlib.h>

typedef uint16_t WCHAR;

int aaApi_SelectProjectDlg(void *parentWindow, const WCHAR *title, int projectId)
{
    const char *named = getenv("DMS_SELECT_PROJECT");
    (void)parentWindow;
    (void)title;
    if (projectId > 0) return projectId;
    return named && atoi(named) > 0 ? atoi(named) : -1;
}
