/*
 * Stand-in for more of dmscli, the DMS client's document API (added by H20 for the dependency tools' DMS client
 * plug-in, DMPWClient): the selected project and its string properties, the SQL select result that no select has
 * filled here, and the client's login dialog, over the folder-tree data source (root $DMS_DATASOURCE; a folder with
 * a ".project" file holding id= is a project). Strings are UTF-16. Only the functions that built code calls.
 */
#include <dirent.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

#include "datasource.h"

typedef int BOOL;
typedef uint16_t WCHAR;
#define MAXP 4096

static char g_project_folder[MAXP];
static props_t g_project_props;
static WCHAR g_project_string[MAXP];

/* the folder of project <id> below <folder> (depth first); 1 when found */
static int find_project(const char *folder, int id, char *out, int size)
{
    DIR *d = opendir(folder);
    struct dirent *e;
    int found = 0;
    if (!d) return 0;
    while (!found && (e = readdir(d))) {
        char path[MAXP], pf[MAXP];
        struct stat st;
        props_t p;
        if (e->d_name[0] == '.') continue;
        snprintf(path, sizeof path, "%s/%s", folder, e->d_name);
        if (stat(path, &st) || !S_ISDIR(st.st_mode)) continue;
        snprintf(pf, sizeof pf, "%s/.project", path);
        props_read(pf, &p);
        if (atoi(props_get(&p, "id")) == id) {
            snprintf(out, size, "%s", path);
            found = 1;
        } else {
            found = find_project(path, id, out, size);
        }
    }
    closedir(d);
    return found;
}

/* selects project <projectId>: 1 when it exists */
int aaApi_SelectProject(int projectId)
{
    const char *root = getenv("DMS_DATASOURCE");
    char pf[MAXP];
    g_project_folder[0] = 0;
    if (!root || !*root || !find_project(root, projectId, g_project_folder, sizeof g_project_folder)) return 0;
    snprintf(pf, sizeof pf, "%s/.project", g_project_folder);
    props_read(pf, &g_project_props);
    return 1;
}

/* a string property of the selected project: 12 name, 13 description, 14 its path below the root */
const WCHAR *aaApi_GetProjectStringProperty(int propertyId, int index)
{
    const char *root = getenv("DMS_DATASOURCE");
    char value[MAXP];
    if (!*g_project_folder || index != 0 || !root) return NULL;
    switch (propertyId) {
    case 12: snprintf(value, sizeof value, "%s", *props_get(&g_project_props, "name") ? props_get(&g_project_props, "name") : strrchr(g_project_folder, '/') + 1); break;
    case 13: snprintf(value, sizeof value, "%s", props_get(&g_project_props, "description")); break;
    case 14: snprintf(value, sizeof value, "%s", g_project_folder + strlen(root) + (g_project_folder[strlen(root)] == '/')); break;
    default: return NULL;
    }
    utf8_to_utf16(value, g_project_string, MAXP);
    return g_project_string;
}

/* a cell of the last SQL select: the data source holds no SQL tables and no select has run, so none */
const WCHAR *aaApi_SqlSelectGetData(int row, int column)
{
    (void)row; (void)column;
    return NULL;
}

/* the client's login dialog: the user of $DMS_USER signs in to the data source when there is one */
BOOL aaApi_LoginDlgExt(void *parent, const WCHAR *title, uint32_t flags, const WCHAR *datasource, const WCHAR *user,
                       const WCHAR *password, const WCHAR *schema, void *reserved)
{
    const char *root = getenv("DMS_DATASOURCE");
    struct stat st;
    (void)parent; (void)title; (void)flags; (void)datasource; (void)user; (void)password; (void)schema; (void)reserved;
    return root && *root && !stat(root, &st) && S_ISDIR(st.st_mode);
}
