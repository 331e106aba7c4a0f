/*
 * Stand-in for dmscli, the DMS client's document API (aaApi_* functions), over the folder-tree data source
 * (root: $DMS_DATASOURCE; signed-in user: $DMS_USER, default "user"):
 *   - every folder under the root is a project; its file ".project" holds id=<int> (and name=, description=);
 *   - every other file is a document; its properties are in <folder>/.docs/<file name>.props (id=, version=,
 *     state=in|out, outuser=, outpath=, description=, attr.<name>=).
 * A document's GUID is made from its id, which stays when it moves: Data1 = document id, Data4 = "DMSDOC";
 * a project's GUID: Data1 = project id, Data4 = "DMSPROJ". Local copies go to the working directory
 * ($DMS_WORKDIR, default $HOME/dms_work), below the document's folder path relative to the root.
 * Strings are UTF-16 (the callers pass CharSet.Unicode). Only the functions that built code calls.
 */
#include <dirent.h>
#include <errno.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <time.h>

#include "datasource.h"

typedef int BOOL;
typedef uint16_t WCHAR;
#define TRUE 1
#define FALSE 0
#define MAXP 4096

typedef struct { int lProjectId; int lDocumentId; } AADOC_ITEM;

/* property ids of aaApi_GetDocument*Property (DOC_PROP) */
enum { P_IS_OUT_TO_ME = 19, P_NAME = 20, P_FILENAME = 21, P_DESC = 22, P_UPDATE_TIME = 25, P_DMSSTATUS = 26,
       P_HAS_FINAL_STATUS = 35, P_MIMETYPE = 56 };
/* moniker flags (AAMONIKERF) */
#define MONIKER_LOCATION 0x1
#define MONIKER_NAME 0x2
#define AADMS_PAR_WRK_WORKING_DIRECTORY 171

/* ---------- data source ---------- */

static const char *root_dir(void)
{
    const char *root = getenv("DMS_DATASOURCE");
    return (root && *root) ? root : NULL;
}

static const char *user_name(void)
{
    const char *user = getenv("DMS_USER");
    return (user && *user) ? user : "user";
}

/* a user's id: a stable number made from the user name (never 0) */
static int user_id(const char *name)
{
    uint32_t h = 5381;
    if (!name || !*name) return 0;
    while (*name) h = h * 33 + (unsigned char)*name++;
    return (int)(h % 2000000000u) + 1;
}

typedef struct {
    int is_project;
    int id, project_id;
    char folder[MAXP];   /* the project folder (absolute) */
    char file[MAXP];     /* the document's file name (documents only) */
} item_t;

typedef struct { int n, cap; item_t *items; int max_id; } scan_t;

static void scan_add(scan_t *s, const item_t *it)
{
    if (s->n == s->cap) { s->cap = s->cap ? s->cap * 2 : 64; s->items = realloc(s->items, sizeof(item_t) * s->cap); }
    s->items[s->n++] = *it;
    if (it->id > s->max_id) s->max_id = it->id;
}

static void scan_folder(scan_t *s, const char *folder, int project_id)
{
    char path[MAXP];
    DIR *d = opendir(folder);
    struct dirent *e;
    if (!d) return;
    while ((e = readdir(d))) {
        struct stat st;
        if (e->d_name[0] == '.') continue;   /* ., .., .project, .docs */
        snprintf(path, sizeof path, "%s/%s", folder, e->d_name);
        if (stat(path, &st)) continue;
        if (S_ISDIR(st.st_mode)) {
            props_t p;
            item_t it = { 1, 0, 0, "", "" };
            char pf[MAXP];
            snprintf(pf, sizeof pf, "%s/.project", path);
            props_read(pf, &p);
            it.id = atoi(props_get(&p, "id"));
            it.project_id = it.id;
            snprintf(it.folder, sizeof it.folder, "%s", path);
            if (it.id > 0) scan_add(s, &it);
            scan_folder(s, path, it.id);
        } else if (project_id > 0) {
            props_t p;
            item_t it = { 0, 0, project_id, "", "" };
            char pp[MAXP];
            snprintf(pp, sizeof pp, "%s/.docs/%s.props", folder, e->d_name);
            props_read(pp, &p);
            it.id = atoi(props_get(&p, "id"));
            snprintf(it.folder, sizeof it.folder, "%s", folder);
            snprintf(it.file, sizeof it.file, "%s", e->d_name);
            scan_add(s, &it);
        }
    }
    closedir(d);
}

/* all projects and documents; a document without an id gets the highest id in use plus one */
static scan_t scan(void)
{
    scan_t s = { 0, 0, NULL, 0 };
    if (!root_dir()) return s;
    scan_folder(&s, root_dir(), 0);
    for (int i = 0; i < s.n; ++i) {
        item_t *it = &s.items[i];
        if (!it->is_project && it->id <= 0) {
            char dir[MAXP], pp[MAXP], num[32];
            props_t p;
            snprintf(dir, sizeof dir, "%s/.docs", it->folder);
            mkdir(dir, 0777);
            snprintf(pp, sizeof pp, "%s/%s.props", dir, it->file);
            props_read(pp, &p);
            it->id = ++s.max_id;
            snprintf(num, sizeof num, "%d", it->id);
            props_set(&p, "id", num);
            if (!*props_get(&p, "state")) props_set(&p, "state", "in");
            props_write(pp, &p);
        }
    }
    return s;
}

static BOOL find(int is_project, int project_id, int id, item_t *out)
{
    scan_t s = scan();
    BOOL found = FALSE;
    for (int i = 0; i < s.n && !found; ++i)
        if (s.items[i].is_project == is_project && s.items[i].id == id && (is_project || project_id <= 0 || s.items[i].project_id == project_id)) {
            *out = s.items[i];
            found = TRUE;
        }
    free(s.items);
    return found;
}

static GUID make_guid(const item_t *it)
{
    GUID g;
    memset(&g, 0, sizeof g);
    g.d1 = (uint32_t)it->id;
    memcpy(g.d4, it->is_project ? "DMSPROJ" : "DMSDOC", it->is_project ? 7 : 6);
    return g;
}

static BOOL find_by_guid(int is_project, const GUID *g, item_t *out)
{
    if (!g) return FALSE;
    if (is_project) {
        if (memcmp(g->d4, "DMSPROJ\0", 8)) return FALSE;
        return find(1, 0, (int)g->d1, out);
    }
    if (memcmp(g->d4, "DMSDOC\0\0", 8)) return FALSE;
    return find(0, 0, (int)g->d1, out);   /* a document by its id, in whichever project it is */
}

static void doc_path(const item_t *it, char *out, int size) { snprintf(out, size, "%s/%s", it->folder, it->file); }
static void props_path(const item_t *it, char *out, int size) { snprintf(out, size, "%s/.docs/%s.props", it->folder, it->file); }

static void working_dir(char *out, int size)
{
    const char *w = getenv("DMS_WORKDIR");
    if (w && *w) snprintf(out, size, "%s", w);
    else snprintf(out, size, "%s/dms_work", getenv("HOME") ? getenv("HOME") : "/tmp");
}

/* where the document's local copy goes: <working dir>/<folder relative to the root>/<file> */
static void local_path(const item_t *it, const char *workdir, char *out, int size)
{
    const char *rel = it->folder + strlen(root_dir());
    snprintf(out, size, "%s%s/%s", workdir, rel, it->file);
}

static BOOL put_string(const char *s, WCHAR *buf, int size)
{
    return buf && size > 0 && utf8_to_utf16(s, buf, size) >= 0;
}

/* ---------- ids and GUIDs ---------- */

BOOL aaApi_GetDocumentGUIDsByIds(int count, const AADOC_ITEM *ids, GUID *guids)
{
    BOOL all = TRUE;
    for (int i = 0; i < count; ++i) {
        item_t it;
        memset(&guids[i], 0, sizeof(GUID));
        if (find(0, ids[i].lProjectId, ids[i].lDocumentId, &it)) guids[i] = make_guid(&it);
        else all = FALSE;
    }
    return all;
}

BOOL aaApi_GetDocumentIdsByGUIDs(int count, const GUID *guids, AADOC_ITEM *ids)
{
    BOOL all = TRUE;
    for (int i = 0; i < count; ++i) {
        item_t it;
        if (find_by_guid(0, &guids[i], &it)) { ids[i].lProjectId = it.project_id; ids[i].lDocumentId = it.id; }
        else { ids[i].lProjectId = ids[i].lDocumentId = 0; all = FALSE; }
    }
    return all;
}

/* ---------- the selected document and its properties ---------- */

static item_t g_selected;
static props_t g_selected_props;
static int g_has_selection = 0;
static WCHAR g_string_property[MAXP];

int aaApi_GUIDSelectDocument(const GUID *docGuid)
{
    char pp[MAXP];
    g_has_selection = find_by_guid(0, docGuid, &g_selected);
    if (!g_has_selection) return 0;
    props_path(&g_selected, pp, sizeof pp);
    props_read(pp, &g_selected_props);
    return 1;
}

int aaApi_GUIDSelectProject(const GUID *projGuid)
{
    item_t it;
    return find_by_guid(1, projGuid, &it) ? 1 : 0;
}

/* the data source keeps one version of each document */
int aaApi_GUIDSelectDocumentVersions(const GUID *docGuid)
{
    item_t it;
    return find_by_guid(0, docGuid, &it) ? 1 : -1;
}

static BOOL out_to_me(const props_t *p)
{
    return !strcmp(props_get(p, "state"), "out") && !strcmp(props_get(p, "outuser"), user_name());
}

static const char *mime_type(const char *file)
{
    static const char *types[][2] = { { ".dwg", "image/vnd.dwg" }, { ".dgn", "image/vnd.dgn" }, { ".pdf", "application/pdf" },
                                      { ".txt", "text/plain" }, { ".xml", "text/xml" }, { ".png", "image/png" },
                                      { ".jpg", "image/jpeg" }, { ".doc", "application/msword" } };
    const char *ext = strrchr(file, '.');
    for (size_t i = 0; ext && i < sizeof types / sizeof types[0]; ++i)
        if (!strcasecmp(ext, types[i][0])) return types[i][1];
    return "application/octet-stream";
}

const WCHAR *aaApi_GetDocumentStringProperty(int propertyId, int index)
{
    char value[MAXP], path[MAXP];
    struct stat st;
    if (!g_has_selection || index != 0) return NULL;
    switch (propertyId) {
    case P_NAME: snprintf(value, sizeof value, "%s", *props_get(&g_selected_props, "name") ? props_get(&g_selected_props, "name") : g_selected.file); break;
    case P_FILENAME: snprintf(value, sizeof value, "%s", g_selected.file); break;
    case P_DESC: snprintf(value, sizeof value, "%s", props_get(&g_selected_props, "description")); break;
    case P_DMSSTATUS: snprintf(value, sizeof value, "%s", !strcmp(props_get(&g_selected_props, "state"), "out") ? "CO" : "CI"); break;
    case P_MIMETYPE: snprintf(value, sizeof value, "%s", mime_type(g_selected.file)); break;
    case P_UPDATE_TIME:
        doc_path(&g_selected, path, sizeof path);
        if (stat(path, &st)) return NULL;
        strftime(value, sizeof value, "%Y-%m-%d %H:%M:%S", localtime(&st.st_mtime));
        break;
    default: return NULL;
    }
    utf8_to_utf16(value, g_string_property, MAXP);
    return g_string_property;
}

int aaApi_GetDocumentNumericProperty(int propertyId, int index)
{
    if (!g_has_selection || index != 0) return 0;
    switch (propertyId) {
    case P_IS_OUT_TO_ME: return out_to_me(&g_selected_props);
    case P_HAS_FINAL_STATUS: return 0;   /* the data source holds no final status */
    default: return 0;
    }
}

/* ---------- session, user, settings ---------- */

int aaApi_GetCurrentUserId(void)
{
    return root_dir() ? user_id(user_name()) : 0;
}

BOOL aaApi_GetCurrentSession2(int64_t *session)
{
    struct stat st;
    BOOL open = root_dir() && !stat(root_dir(), &st) && S_ISDIR(st.st_mode);
    if (session) *session = open ? 1 : 0;
    return open;
}

BOOL aaApi_GetUserStringSetting(int param, WCHAR *value, int length)
{
    char dir[MAXP];
    if (param != AADMS_PAR_WRK_WORKING_DIRECTORY) return FALSE;
    working_dir(dir, sizeof dir);
    return put_string(dir, value, length);
}

/* ---------- check-out, copy-out, check-in, free ---------- */

BOOL aaApi_GUIDGetDocumentFileName(const GUID *docGuid, WCHAR *fileName, int bufferSize)
{
    item_t it;
    props_t p;
    char pp[MAXP], local[MAXP], workdir[MAXP];
    if (!find_by_guid(0, docGuid, &it)) return FALSE;
    props_path(&it, pp, sizeof pp);
    props_read(pp, &p);
    if (*props_get(&p, "outpath") && (strcmp(props_get(&p, "state"), "out") || out_to_me(&p)))
        snprintf(local, sizeof local, "%s", props_get(&p, "outpath"));
    else {
        working_dir(workdir, sizeof workdir);
        local_path(&it, workdir, local, sizeof local);
    }
    return put_string(local, fileName, bufferSize);
}

static BOOL copy_to_working_dir(const item_t *it, const WCHAR *workdirW, char *local, int size)
{
    char workdir[MAXP], src[MAXP];
    utf16_to_utf8(workdirW, workdir, sizeof workdir);
    if (!*workdir) working_dir(workdir, sizeof workdir);
    local_path(it, workdir, local, size);
    doc_path(it, src, sizeof src);
    return copy_file(src, local);
}

BOOL aaApi_GUIDCheckOutDocument(const GUID *docGuid, const WCHAR *workdir, WCHAR *fileName, int bufferSize)
{
    item_t it;
    props_t p;
    char pp[MAXP], local[MAXP];
    if (!find_by_guid(0, docGuid, &it)) return FALSE;
    props_path(&it, pp, sizeof pp);
    props_read(pp, &p);
    if (!strcmp(props_get(&p, "state"), "out") && !out_to_me(&p)) return FALSE;   /* out to another user */
    if (out_to_me(&p) && *props_get(&p, "outpath"))
        snprintf(local, sizeof local, "%s", props_get(&p, "outpath"));   /* already out: keep the user's copy */
    else if (!copy_to_working_dir(&it, workdir, local, sizeof local))
        return FALSE;
    props_set(&p, "state", "out");
    props_set(&p, "outuser", user_name());
    props_set(&p, "outpath", local);
    if (!props_write(pp, &p)) return FALSE;
    if (fileName) put_string(local, fileName, bufferSize);
    return TRUE;
}

BOOL aaApi_GUIDCopyOutDocument(const GUID *docGuid, const WCHAR *workdir, WCHAR *fileName, int bufferSize)
{
    item_t it;
    props_t p;
    char pp[MAXP], local[MAXP];
    if (!find_by_guid(0, docGuid, &it)) return FALSE;
    props_path(&it, pp, sizeof pp);
    props_read(pp, &p);
    if (out_to_me(&p) && *props_get(&p, "outpath"))
        snprintf(local, sizeof local, "%s", props_get(&p, "outpath"));   /* checked out: the copy is the user's work */
    else {
        if (!copy_to_working_dir(&it, workdir, local, sizeof local)) return FALSE;
        if (strcmp(props_get(&p, "state"), "out")) {
            props_set(&p, "outpath", local);
            if (!props_write(pp, &p)) return FALSE;
        }
    }
    if (fileName) put_string(local, fileName, bufferSize);
    return TRUE;
}

BOOL aaApi_GUIDCheckInDocument(const GUID *docGuid)
{
    item_t it;
    props_t p;
    char pp[MAXP], path[MAXP];
    if (!find_by_guid(0, docGuid, &it)) return FALSE;
    props_path(&it, pp, sizeof pp);
    props_read(pp, &p);
    if (!out_to_me(&p)) return FALSE;
    doc_path(&it, path, sizeof path);
    if (*props_get(&p, "outpath") && !copy_file(props_get(&p, "outpath"), path)) return FALSE;
    props_set(&p, "state", "in");
    props_set(&p, "outuser", "");
    return props_write(pp, &p);
}

BOOL aaApi_GUIDFreeDocument(const GUID *docGuid, uint32_t userId)
{
    item_t it;
    props_t p;
    char pp[MAXP];
    if (!find_by_guid(0, docGuid, &it)) return FALSE;
    props_path(&it, pp, sizeof pp);
    props_read(pp, &p);
    if (strcmp(props_get(&p, "state"), "out") || user_id(props_get(&p, "outuser")) != (int)userId) return FALSE;
    props_set(&p, "state", "in");
    props_set(&p, "outuser", "");
    return props_write(pp, &p);
}

/* ---------- monikers ---------- */

static BOOL monikers_by_guids(int is_project, int count, const GUID *guids, moniker_t **out)
{
    moniker_t *m = calloc(count > 0 ? count : 1, sizeof(moniker_t));
    for (int i = 0; i < count; ++i) {
        item_t it;
        if (!find_by_guid(is_project, &guids[i], &it)) { free(m); *out = NULL; return FALSE; }
        m[i].is_project = is_project;
        m[i].guid = guids[i];
        snprintf(m[i].folder, sizeof m[i].folder, "%s", it.folder);
        snprintf(m[i].file, sizeof m[i].file, "%s", it.file);
    }
    *out = m;
    return TRUE;
}

BOOL aaApi_GetDocumentMonikersByGuids(int count, const GUID *guids, moniker_t **monikers)
{
    return monikers_by_guids(0, count, guids, monikers);
}

BOOL aaApi_GetProjectMonikersByGuids(int count, const GUID *guids, moniker_t **monikers)
{
    return monikers_by_guids(1, count, guids, monikers);
}

/* one block: count string pointers, then the strings; freed by aaApi_Free */
BOOL aaApi_MonikersToStrings(int count, const intptr_t *monikers, WCHAR ***strings, uint32_t flags)
{
    char text[2 * MAXP];
    size_t total = sizeof(WCHAR *) * count, used;
    char *block;
    WCHAR **ptrs;
    for (int pass = 0; pass < 2; ++pass) {
        used = sizeof(WCHAR *) * count;
        for (int i = 0; i < count; ++i) {
            const moniker_t *m = moniker_resolve(monikers[i]);
            if (!m) return FALSE;
            if ((flags & MONIKER_LOCATION) && !(flags & MONIKER_NAME)) snprintf(text, sizeof text, "%s", m->folder);
            else if ((flags & MONIKER_NAME) && !(flags & MONIKER_LOCATION) && !m->is_project) snprintf(text, sizeof text, "%s", m->file);
            else if (m->is_project) snprintf(text, sizeof text, "%s", m->folder);
            else snprintf(text, sizeof text, "%s/%s", m->folder, m->file);
            if (pass == 0) total += sizeof(WCHAR) * (strlen(text) + 1);
            else {
                ptrs[i] = (WCHAR *)(block + used);
                utf8_to_utf16(text, ptrs[i], (int)(strlen(text) + 1));
                used += sizeof(WCHAR) * (strlen(text) + 1);
            }
        }
        if (pass == 0) { block = malloc(total); ptrs = (WCHAR **)block; }
    }
    *strings = ptrs;
    return TRUE;
}

static moniker_t *g_parsed[256];
static int g_parsed_count = 0;

/* a data source path (absolute, or relative to the root) to a moniker; monikers[i] is its number */
BOOL aaApi_StringsToMonikers(int count, int32_t *monikers, const WCHAR **strings, uint32_t flags)
{
    (void)flags;
    for (int i = 0; i < count; ++i) {
        char text[MAXP], path[MAXP];
        scan_t s = scan();
        moniker_t *m = NULL;
        utf16_to_utf8(strings[i], text, sizeof text);
        if (text[0] == '/') snprintf(path, sizeof path, "%s", text);
        else snprintf(path, sizeof path, "%s/%s", root_dir() ? root_dir() : "", text);
        while (strlen(path) > 1 && path[strlen(path) - 1] == '/') path[strlen(path) - 1] = 0;
        for (int j = 0; j < s.n && !m; ++j) {
            char full[MAXP];
            if (s.items[j].is_project) snprintf(full, sizeof full, "%s", s.items[j].folder);
            else doc_path(&s.items[j], full, sizeof full);
            if (!strcmp(full, path)) {
                m = calloc(1, sizeof(moniker_t));
                m->is_project = s.items[j].is_project;
                m->guid = make_guid(&s.items[j]);
                snprintf(m->folder, sizeof m->folder, "%s", s.items[j].folder);
                snprintf(m->file, sizeof m->file, "%s", s.items[j].file);
            }
        }
        free(s.items);
        if (!m || g_parsed_count == 256) { free(m); monikers[i] = 0; return FALSE; }
        g_parsed[g_parsed_count++] = m;
        monikers[i] = g_parsed_count;
    }
    return TRUE;
}

/* a number up to the count of parsed monikers is one of them; else the handle is a moniker's address */
const moniker_t *moniker_resolve(intptr_t handle)
{
    uint32_t number = (uint32_t)handle;
    if (number >= 1 && number <= (uint32_t)g_parsed_count) return g_parsed[number - 1];
    return (uintptr_t)handle < 4096 ? NULL : (const moniker_t *)handle;
}

static const GUID *moniker_guid(intptr_t moniker, int is_project)
{
    const moniker_t *m = moniker_resolve(moniker);
    return m && m->is_project == is_project ? &m->guid : NULL;
}

const GUID *aaApi_GetDocumentGuidFromMoniker(intptr_t moniker) { return moniker_guid(moniker, 0); }
const GUID *aaApi_GetProjectGuidFromMoniker(intptr_t moniker) { return moniker_guid(moniker, 1); }
