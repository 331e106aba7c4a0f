/*
 * More of the DMS client's document API over the folder-tree data source: a project's name path
 * (aaApi_GetProjectNamePath2), its folders' names (or descriptions) from the data source's root down, joined by the
 * separator asked for. The folder's name is its .project's name=, else the folder's own name.
 */
#include <dirent.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include "datasource.h"

int aaApi_SetLastError(int errorId, const uint16_t *message, const uint16_t *detail);

/* the path of the project's folder below dir, as names joined by sep, in out (1: found) */
static int find(const char *dir, int projectId, int useDesc, char sep, const char *prefix, char *out, size_t size)
{
    DIR *d = opendir(dir);
    struct dirent *e;
    int found = 0;
    if (!d) return 0;
    while (!found && (e = readdir(d))) {
        char path[4096], file[4200], name[4096];
        struct stat st;
        if (e->d_name[0] == '.') continue;
        snprintf(path, sizeof path, "%s/%s", dir, e->d_name);
        if (stat(path, &st) != 0 || !S_ISDIR(st.st_mode)) continue;
        props_t p;
        snprintf(file, sizeof file, "%s/.project", path);
        props_read(file, &p);
        const char *label = useDesc && *props_get(&p, "description") ? props_get(&p, "description")
                          : *props_get(&p, "name") ? props_get(&p, "name") : e->d_name;
        if (*prefix) snprintf(name, sizeof name, "%s%c%s", prefix, sep, label);
        else snprintf(name, sizeof name, "%s", label);
        if (atoi(props_get(&p, "id")) == projectId) {
            snprintf(out, size, "%s", name);
            found = 1;
        } else {
            found = find(path, projectId, useDesc, sep, name, out, size);
        }
    }
    closedir(d);
    return found;
}

int aaApi_GetProjectNamePath2(int projectId, int useDesc, uint16_t separator, uint16_t *buffer, int bufferLen)
{
    char path[8192];
    uint16_t message[64];
    const char *root = getenv("DMS_DATASOURCE");
    if (!buffer || bufferLen <= 0 || !root || !*root || !find(root, projectId, useDesc, (char)separator, "", path, sizeof path)) {
        utf8_to_utf16("The project was not found.", message, 64);
        aaApi_SetLastError(50004, message, message);
        return 0;
    }
    if ((int)strlen(path) >= bufferLen) return 0;
    utf8_to_utf16(path, buffer, bufferLen);
    return 1;
}
