/*
 * More of the DMS client's API over the folder-tree data source, for the landmark data export and import (052): the
 * current session (the data source has one, 1, while its root exists; aaApi_GetCurrentSession2 is in dmscli.c) and
 * whether the user signed in ($DMS_USER, default "user") administers it: named on a line of "<root>/.administrators".
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include "datasource.h"

int aaApi_SetLastError(int errorId, const uint16_t *message, const uint16_t *detail);

static void fail(int id, const char *text)
{
    uint16_t w[128];
    utf8_to_utf16(text, w, 128);
    aaApi_SetLastError(id, w, w);
}

int aaApi_SetCurrentSession2(int64_t session)
{
    struct stat st;
    const char *root = getenv("DMS_DATASOURCE");
    if (session != 1 || !root || stat(root, &st) != 0 || !S_ISDIR(st.st_mode)) {
        fail(50005, "The session is not open.");
        return 0;
    }
    return 1;
}

int aaApi_IsCurrentUserAdmin(void)
{
    char path[4096], line[256];
    const char *root = getenv("DMS_DATASOURCE"), *user = getenv("DMS_USER");
    if (!user || !*user) user = "user";
    if (!root || !*root) return 0;
    snprintf(path, sizeof path, "%s/.administrators", root);
    FILE *f = fopen(path, "r");
    if (!f) return 0;
    int admin = 0;
    while (!admin && fgets(line, sizeof line, f)) {
        line[strcspn(line, "\r\n")] = 0;
        admin = strcmp(line, user) == 0;
    }
    fclose(f);
    return admin;
}
