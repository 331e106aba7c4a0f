/*
 * Stand-in for dmscli's datasource and last-error functions (aaApi_GetActiveDatasource,
 * aaApi_GetLastError*), beside dmscli.c: the active datasource is the folder-tree data source
 * $DMS_DATASOURCE; there is none when it is unset or not a folder. The last error is the one aaApi_SetLastError
 * recorded (the API's own failures record theirs through it); "none" (id 0, empty texts) until then.
 */
#include <stdint.h>
#include <stdlib.h>
#include <sys/stat.h>

static int datasource_handle = 1;
static const uint16_t empty_text[1] = { 0 };

void *aaApi_GetActiveDatasource(void)
{
    const char *root = getenv("DMS_DATASOURCE");
    struct stat st;
    if (!root || stat(root, &st) != 0 || !S_ISDIR(st.st_mode)) return NULL;
    return &datasource_handle;
}

static int last_error_id = 0;
static uint16_t last_error_message[1024], last_error_detail[1024];

static void copy_text(uint16_t *to, const uint16_t *from)
{
    int n = 0;
    while (from && from[n] && n < 1023) { to[n] = from[n]; ++n; }
    to[n] = 0;
}

int aaApi_SetLastError(int errorId, const uint16_t *message, const uint16_t *detail)
{
    last_error_id = errorId;
    copy_text(last_error_message, message);
    copy_text(last_error_detail, detail);
    return 1;
}

int aaApi_GetLastErrorId(void) { return last_error_id; }
const uint16_t *aaApi_GetLastErrorMessage(void) { return last_error_id ? last_error_message : empty_text; }
const uint16_t *aaApi_GetLastErrorDetail(void) { return last_error_id ? last_error_detail : empty_text; }
