/*
 * Stand-in for the DMS server's API (the aaApi_* and dmsChklSet* functions that the server extension 109 calls), over
 * the same folder-tree data source as the client's stand-in (stubs/native/dmscli): root $DMS_DATASOURCE; every folder
 * is a project (".project": id=, name=, description=, environment=), every other file a document whose properties stand
 * in <folder>/.docs/<file>.props (id=, name=, description=, version=, versionno=, original=, state=, outuser=).
 * GUIDs are made from the ids as dmscli makes them. Local copies go below $DMS_WORKDIR (default $HOME/dms_work).
 * Strings are UTF-16. Only the functions that built code calls.
 */
#include <dirent.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

#include "../shared/datasource.h"

typedef uint16_t WCHAR;
typedef struct { uint32_t d1; uint16_t d2, d3; uint8_t d4[8]; } GUID;
#define MAXP 4096

/* the columns of the project and document buffers (the server extension's schema names them); a project's environment
   is column 21, its GUID 25, its parent's 26, whether it has sub-projects 27 and how many documents it holds 28; a
   document's GUID 47 */
enum { COL_ID = 1, COL_PROJECT = 2, COL_NAME = 5, COL_DESC = 6, COL_FILE = 8, COL_VERSION = 9, COL_VERSIONNO = 10,
       COL_ORIGINAL = 11, COL_STATE = 12, COL_OUTUSER = 13, COL_ENVIRONMENT = 21, COL_PARENT = 22, COL_PROJECT_GUID = 25, COL_PARENT_GUID = 26,
       COL_HAS_SUBPROJECTS = 27, COL_DOCUMENT_COUNT = 28, COL_DOCUMENT_GUID = 47 };

static const char *root(void) { const char *r = getenv("DMS_DATASOURCE"); return r && *r ? r : NULL; }

static void to_utf16(const char *in, WCHAR *out, int size)
{
    const unsigned char *s = (const unsigned char *)in;
    int n = 0;
    while (*s && n < size - 2) {
        uint32_t c = *s++;
        if (c >= 0xF0) { c = (c & 7) << 18; c |= (*s++ & 0x3F) << 12; c |= (*s++ & 0x3F) << 6; c |= *s++ & 0x3F; }
        else if (c >= 0xE0) { c = (c & 0xF) << 12; c |= (*s++ & 0x3F) << 6; c |= *s++ & 0x3F; }
        else if (c >= 0xC0) { c = (c & 0x1F) << 6; c |= *s++ & 0x3F; }
        if (c >= 0x10000) { c -= 0x10000; out[n++] = (WCHAR)(0xD800 + (c >> 10)); out[n++] = (WCHAR)(0xDC00 + (c & 0x3FF)); }
        else out[n++] = (WCHAR)c;
    }
    out[n] = 0;
}

/* ---------- the data source ---------- */

typedef struct {
    int is_project, id, project_id, parent, original, versionno, subprojects, documents, environment;
    char folder[MAXP], file[512], name[512], desc[1024], version[128], state[16], outuser[128];
} entry_t;
typedef struct { int n, cap, max_doc; entry_t *e; } list_t;

static void add(list_t *l, const entry_t *e)
{
    if (l->n == l->cap) { l->cap = l->cap ? l->cap * 2 : 64; l->e = realloc(l->e, sizeof(entry_t) * l->cap); }
    l->e[l->n++] = *e;
    if (!e->is_project && e->id > l->max_doc) l->max_doc = e->id;
}

static void walk(list_t *l, const char *folder, int project_id)
{
    char path[MAXP], pf[MAXP];
    DIR *d = opendir(folder);
    struct dirent *de;
    if (!d) return;
    while ((de = readdir(d))) {
        struct stat st;
        props_t p;
        entry_t e;
        if (de->d_name[0] == '.') continue;
        snprintf(path, sizeof path, "%s/%s", folder, de->d_name);
        if (stat(path, &st)) continue;
        memset(&e, 0, sizeof e);
        if (S_ISDIR(st.st_mode)) {
            snprintf(pf, sizeof pf, "%s/.project", path);
            props_read(pf, &p);
            e.is_project = 1;
            e.id = e.project_id = atoi(props_get(&p, "id"));
            e.parent = project_id;
            e.environment = atoi(props_get(&p, "environment"));
            snprintf(e.folder, sizeof e.folder, "%s", path);
            snprintf(e.name, sizeof e.name, "%s", *props_get(&p, "name") ? props_get(&p, "name") : de->d_name);
            snprintf(e.desc, sizeof e.desc, "%s", props_get(&p, "description"));
            if (e.id > 0) add(l, &e);
            walk(l, path, e.id);
        } else if (project_id > 0) {
            snprintf(pf, sizeof pf, "%s/.docs/%s.props", folder, de->d_name);
            props_read(pf, &p);
            e.id = atoi(props_get(&p, "id"));
            e.project_id = e.parent = project_id;
            e.original = atoi(props_get(&p, "original"));
            e.versionno = atoi(props_get(&p, "versionno"));
            snprintf(e.folder, sizeof e.folder, "%s", folder);
            snprintf(e.file, sizeof e.file, "%s", de->d_name);
            snprintf(e.name, sizeof e.name, "%s", *props_get(&p, "name") ? props_get(&p, "name") : de->d_name);
            snprintf(e.desc, sizeof e.desc, "%s", props_get(&p, "description"));
            snprintf(e.version, sizeof e.version, "%s", props_get(&p, "version"));
            snprintf(e.state, sizeof e.state, "%s", *props_get(&p, "state") ? props_get(&p, "state") : "in");
            snprintf(e.outuser, sizeof e.outuser, "%s", props_get(&p, "outuser"));
            if (e.id > 0) add(l, &e);
        }
    }
    closedir(d);
}

static list_t load(void)
{
    list_t l = { 0, 0, 0, NULL };
    if (root()) walk(&l, root(), 0);
    return l;
}

static const entry_t *find_entry(const list_t *l, int is_project, int project_id, int id)
{
    for (int i = 0; i < l->n; ++i)
        if (l->e[i].is_project == is_project && l->e[i].id == id && (is_project || l->e[i].project_id == project_id)) return &l->e[i];
    return NULL;
}

static GUID guid_of(const entry_t *e)
{
    GUID g;
    memset(&g, 0, sizeof g);
    g.d1 = (uint32_t)e->id;
    if (e->is_project) memcpy(g.d4, "DMSPROJ", 7);
    else { g.d2 = (uint16_t)((uint32_t)e->project_id >> 16); g.d3 = (uint16_t)(e->project_id & 0xFFFF); memcpy(g.d4, "DMSDOC", 6); }
    return g;
}

/* ---------- start, sessions ---------- */

static int g_sessions = 0;

int aaApi_Initialize(int flags) { (void)flags; return 1; }
void aaApi_Uninitialize(void) { g_sessions = 0; }
void aaApi_UninitializeLogging(void) { }

/* opens a session on the data source named (its root folder's path or name; NULL: the one set); 0 when there is none */
static const char *user_name(void);

/* opens a session on the data source named (its root folder's path or name; NULL: the one set) for a user (NULL: the
   server's own session); a user with a password in "<root>/.passwords" must give it; 0 when refused */
intptr_t aaApi_Login(const WCHAR *datasource, const WCHAR *user, const WCHAR *password)
{
    char ds[MAXP], u[256], pw[256], path[MAXP];
    const char *r = root(), *base;
    struct stat st;
    props_t p;
    if (!r || stat(r, &st) || !S_ISDIR(st.st_mode)) return 0;
    utf16_to_utf8(datasource, ds, sizeof ds);
    base = strrchr(r, '/') ? strrchr(r, '/') + 1 : r;
    if (*ds && strcmp(ds, r) && strcmp(ds, base)) return 0;
    utf16_to_utf8(user, u, sizeof u);
    utf16_to_utf8(password, pw, sizeof pw);
    snprintf(path, sizeof path, "%s/.passwords", r);
    props_read(path, &p);
    if (*u && *props_get(&p, u) && strcmp(props_get(&p, u), pw)) return 0;
    return ++g_sessions;
}

int aaApi_Logout(intptr_t session) { return session > 0 && session <= g_sessions; }

/* the data source's name: its root folder's name */
int aaApi_GetDatasourceName(WCHAR *out, int size)
{
    const char *r = root();
    if (!r || !out) return 0;
    to_utf16(strrchr(r, '/') ? strrchr(r, '/') + 1 : r, out, size);
    return 1;
}

/* ---------- data buffers of projects and documents ---------- */

/* a data buffer: rows of projects or documents, or rows of a table file (fields separated by tabs) */
typedef struct { int n; entry_t *rows; char **lines; WCHAR text[MAXP]; GUID guid; } buffer_t;

/* field column (1-based) of a table line, copied into out */
static void field(const char *line, int column, char *out, int size)
{
    const char *start = line;
    out[0] = 0;
    for (int i = 1; i < column && start; ++i) { start = strchr(start, '\t'); if (start) ++start; }
    if (!start) return;
    snprintf(out, size, "%.*s", (int)strcspn(start, "\t\r\n"), start);
}

static int parse_guid(const char *text, GUID *g)
{
    unsigned int d[11];
    memset(g, 0, sizeof *g);
    if (sscanf(text, "%*[{]%8x-%4x-%4x-%2x%2x-%2x%2x%2x%2x%2x%2x", &d[0], &d[1], &d[2], &d[3], &d[4], &d[5], &d[6], &d[7], &d[8], &d[9], &d[10]) != 11
        && sscanf(text, "%8x-%4x-%4x-%2x%2x-%2x%2x%2x%2x%2x%2x", &d[0], &d[1], &d[2], &d[3], &d[4], &d[5], &d[6], &d[7], &d[8], &d[9], &d[10]) != 11)
        return 0;
    g->d1 = d[0]; g->d2 = (uint16_t)d[1]; g->d3 = (uint16_t)d[2];
    for (int i = 0; i < 8; ++i) g->d4[i] = (uint8_t)d[3 + i];
    return 1;
}

/* the rows of the data source's table file "<root>/.<name>" (none where it is missing) */
void *aaApi_SelectTable(const WCHAR *name)
{
    char table[256], path[MAXP], line[4096];
    buffer_t *b = calloc(1, sizeof *b);
    FILE *f;
    int cap = 0;
    utf16_to_utf8(name, table, sizeof table);
    if (!root() || !*table || strchr(table, '/')) return b;
    snprintf(path, sizeof path, "%s/.%s", root(), table);
    if (!(f = fopen(path, "r"))) return b;
    while (fgets(line, sizeof line, f)) {
        line[strcspn(line, "\r\n")] = 0;
        if (!*line) continue;
        if (b->n == cap) { cap = cap ? cap * 2 : 16; b->lines = realloc(b->lines, sizeof(char *) * cap); }
        b->lines[b->n++] = strdup(line);
    }
    fclose(f);
    return b;
}

static buffer_t *select_rows(int is_project, int parent, int id)
{
    list_t l = load();
    buffer_t *b = calloc(1, sizeof *b);
    b->rows = malloc(sizeof(entry_t) * (l.n ? l.n : 1));
    for (int i = 0; i < l.n; ++i) {
        const entry_t *e = &l.e[i];
        if (e->is_project != is_project) continue;
        if (id > 0 ? e->id == id && (is_project || parent < 0 || e->project_id == parent) : parent < 0 || e->parent == parent) b->rows[b->n++] = *e;
    }
    for (int r = 0; is_project && r < b->n; ++r)
        for (int i = 0; i < l.n; ++i)
            if (l.e[i].parent == b->rows[r].id) ++*(l.e[i].is_project ? &b->rows[r].subprojects : &b->rows[r].documents);
    free(l.e);
    return b;
}

/* the sub-projects of project parentId (0: the top level; below 0: all projects), or only project projectId when it is
   above 0 */
void *aaApi_SelectProjectDataBuffer(int parentId, int projectId) { return select_rows(1, parentId, projectId); }

/* the documents of project projectId (below 0: of all projects), or only document documentId when it is above 0 */
void *aaApi_SelectDocumentDataBuffer(int projectId, int documentId) { return select_rows(0, projectId, documentId); }

int aaApi_DmsDataBufferGetCount(void *buffer) { return buffer ? ((buffer_t *)buffer)->n : -1; }

int aaApi_DmsDataBufferGetNumericProperty(void *buffer, int propertyId, int index)
{
    buffer_t *b = buffer;
    char text[1024];
    if (!b || index < 0 || index >= b->n) return 0;
    if (b->lines) { field(b->lines[index], propertyId, text, sizeof text); return atoi(text); }
    switch (propertyId) {
    case COL_ID: return b->rows[index].id;
    case COL_PROJECT: return b->rows[index].project_id;
    case COL_PARENT: return b->rows[index].parent;
    case COL_ENVIRONMENT: return b->rows[index].environment;
    case COL_VERSIONNO: return b->rows[index].versionno;
    case COL_ORIGINAL: return b->rows[index].original;
    case COL_HAS_SUBPROJECTS: return b->rows[index].subprojects > 0;
    case COL_DOCUMENT_COUNT: return b->rows[index].documents;
    default: return 0;
    }
}

const WCHAR *aaApi_DmsDataBufferGetStringProperty(void *buffer, int propertyId, int index)
{
    buffer_t *b = buffer;
    const char *s = NULL;
    char text[1024];
    if (!b || index < 0 || index >= b->n) return NULL;
    if (b->lines) { field(b->lines[index], propertyId, text, sizeof text); to_utf16(text, b->text, MAXP); return b->text; }
    switch (propertyId) {
    case COL_NAME: s = b->rows[index].name; break;
    case COL_DESC: s = b->rows[index].desc; break;
    case COL_FILE: s = b->rows[index].file; break;
    case COL_VERSION: s = b->rows[index].version; break;
    case COL_STATE: s = b->rows[index].state; break;
    case COL_OUTUSER: s = b->rows[index].outuser; break;
    default: return NULL;
    }
    to_utf16(s, b->text, MAXP);
    return b->text;
}

const GUID *aaApi_DmsDataBufferGetGuidProperty(void *buffer, int propertyId, int index)
{
    buffer_t *b = buffer;
    char text[128];
    if (!b || index < 0 || index >= b->n) return NULL;
    if (b->lines) { field(b->lines[index], propertyId, text, sizeof text); return parse_guid(text, &b->guid) ? &b->guid : NULL; }
    if ((!b->rows[index].is_project && propertyId == COL_PROJECT_GUID) || (b->rows[index].is_project && propertyId == COL_PARENT_GUID)) {
        /* a document's project, a project's parent (none at the top level) */
        entry_t project;
        memset(&project, 0, sizeof project);
        project.is_project = 1;
        project.id = b->rows[index].is_project ? b->rows[index].parent : b->rows[index].project_id;
        if (project.id <= 0) return NULL;
        b->guid = guid_of(&project);
        return &b->guid;
    }
    if (propertyId != (b->rows[index].is_project ? COL_PROJECT_GUID : COL_DOCUMENT_GUID)) return NULL;
    b->guid = guid_of(&b->rows[index]);
    return &b->guid;
}

void aaApi_DmsDataBufferFree(void *buffer)
{
    buffer_t *b = buffer;
    if (!b) return;
    for (int i = 0; b->lines && i < b->n; ++i) free(b->lines[i]);
    free(b->lines);
    free(b->rows);
    free(b);
}

/* ---------- files ---------- */

/* copies a document's file into directory workdir (NULL: $DMS_WORKDIR below the folder's path); its path in outPath */
int aaApi_CopyOutDocument(int projectId, int documentId, const WCHAR *workdir, WCHAR *outPath, int size)
{
    list_t l = load();
    const entry_t *doc = find_entry(&l, 0, projectId, documentId);
    char from[MAXP], to[MAXP], dir[MAXP];
    int ok;
    if (!doc) { free(l.e); return 0; }
    utf16_to_utf8(workdir, dir, sizeof dir);
    snprintf(from, sizeof from, "%s/%s", doc->folder, doc->file);
    if (*dir) snprintf(to, sizeof to, "%s/%s", dir, doc->file);
    else {
        const char *w = getenv("DMS_WORKDIR");
        snprintf(to, sizeof to, "%s%s/%s", w && *w ? w : getenv("HOME") ? getenv("HOME") : "/tmp",
                 w && *w ? doc->folder + strlen(root()) : "/dms_work", doc->file);
    }
    free(l.e);
    ok = copy_file(from, to);
    if (ok && outPath) to_utf16(to, outPath, size);
    return ok;
}

/* a new version of a document: a copy of its file named with the version number, with original= and versionno=;
   returns the new document's id, 0 on failure */
int aaApi_NewDocumentVersion(int projectId, int documentId, const WCHAR *version)
{
    list_t l = load();
    const entry_t *doc = find_entry(&l, 0, projectId, documentId);
    char from[MAXP], file[512], ext[128] = "", pp[MAXP], to[MAXP], num[32], *dot;
    int original, versionno = 0, id = l.max_doc + 1;
    props_t p = { 0 };
    struct stat st;
    if (!doc) { free(l.e); return 0; }
    original = doc->original > 0 ? doc->original : doc->id;
    for (int i = 0; i < l.n; ++i)
        if (!l.e[i].is_project && (l.e[i].id == original || l.e[i].original == original) && l.e[i].versionno > versionno) versionno = l.e[i].versionno;
    snprintf(from, sizeof from, "%s/%s", doc->folder, doc->file);
    snprintf(file, sizeof file, "%s", doc->file);
    if ((dot = strrchr(file, '.'))) { snprintf(ext, sizeof ext, "%s", dot); *dot = 0; }
    snprintf(file + strlen(file), sizeof file - strlen(file), " (%d)%s", versionno + 1, ext);
    snprintf(to, sizeof to, "%s/%s", doc->folder, file);
    snprintf(pp, sizeof pp, "%s/.docs/%s.props", doc->folder, file);
    props_set(&p, "name", doc->name);
    props_set(&p, "description", doc->desc);
    free(l.e);
    if (!stat(to, &st) || !copy_file(from, to)) return 0;
    snprintf(num, sizeof num, "%d", id);
    props_set(&p, "id", num);
    props_set(&p, "state", "in");
    utf16_to_utf8(version, num, sizeof num);
    props_set(&p, "version", num);
    snprintf(num, sizeof num, "%d", original);
    props_set(&p, "original", num);
    snprintf(num, sizeof num, "%d", versionno + 1);
    props_set(&p, "versionno", num);
    return props_write(pp, &p) ? id : 0;
}

/* ---------- check-out location sets: where the documents of an operation were copied ---------- */

typedef struct { int project, document, type; GUID guid; char dir[MAXP], file[512]; } chkl_row_t;
typedef struct { int n; chkl_row_t rows[256]; WCHAR text[MAXP]; } chkl_t;

void *dmsChklSetCreate(void) { return calloc(1, sizeof(chkl_t)); }

/* records a document's local copy (its full path) with the check-out type (0 copy, 1 check-out, 2 export) */
int dmsChklSetAdd(void *set, int projectId, int documentId, const WCHAR *localPath, int type)
{
    chkl_t *s = set;
    char path[MAXP], *slash;
    entry_t e;
    if (!s || s->n == 256) return 0;
    memset(&e, 0, sizeof e);
    e.id = documentId;
    e.project_id = projectId;
    utf16_to_utf8(localPath, path, sizeof path);
    slash = strrchr(path, '/');
    s->rows[s->n].project = projectId;
    s->rows[s->n].document = documentId;
    s->rows[s->n].type = type;
    s->rows[s->n].guid = guid_of(&e);
    snprintf(s->rows[s->n].file, sizeof s->rows[0].file, "%s", slash ? slash + 1 : path);
    if (slash) *slash = 0;
    snprintf(s->rows[s->n].dir, sizeof s->rows[0].dir, "%s", slash ? path : "");
    return ++s->n;
}

int dmsChklSetGetCount(void *set) { return set ? ((chkl_t *)set)->n : 0; }
int dmsChklSetGetProjectId(void *set, int row) { chkl_t *s = set; return s && row >= 0 && row < s->n ? s->rows[row].project : 0; }
int dmsChklSetGetDocumentId(void *set, int row) { chkl_t *s = set; return s && row >= 0 && row < s->n ? s->rows[row].document : 0; }
int dmsChklSetGetCheckOutType(void *set, int row) { chkl_t *s = set; return s && row >= 0 && row < s->n ? s->rows[row].type : 0; }
const GUID *dmsChklSetGetDocumentGuid(void *set, int row) { chkl_t *s = set; return s && row >= 0 && row < s->n ? &s->rows[row].guid : NULL; }

const WCHAR *dmsChklSetGetLocalDirectory(void *set, int row)
{
    chkl_t *s = set;
    if (!s || row < 0 || row >= s->n) return NULL;
    to_utf16(s->rows[row].dir, s->text, MAXP);
    return s->text;
}

const WCHAR *dmsChklSetGetLocalFileName(void *set, int row)
{
    chkl_t *s = set;
    if (!s || row < 0 || row >= s->n) return NULL;
    to_utf16(s->rows[row].file, s->text, MAXP);
    return s->text;
}

/* the part of the local directory below the working directory ($DMS_WORKDIR), else the whole directory */
const WCHAR *dmsChklSetGetLocalSubDirectoryPart(void *set, int row)
{
    chkl_t *s = set;
    const char *w = getenv("DMS_WORKDIR"), *dir;
    if (!s || row < 0 || row >= s->n) return NULL;
    dir = s->rows[row].dir;
    if (w && *w && !strncmp(dir, w, strlen(w))) for (dir += strlen(w); *dir == '/'; ++dir);
    to_utf16(dir, s->text, MAXP);
    return s->text;
}

void dmsChklSetFree(void *set) { free(set); }

/* where a document's file is kept in the data source */
int aaApi_GetDocumentStoragePath(int projectId, int documentId, WCHAR *path, int size)
{
    list_t l = load();
    const entry_t *doc = find_entry(&l, 0, projectId, documentId);
    char full[MAXP];
    if (doc) {
        snprintf(full, sizeof full, "%s/%s", doc->folder, doc->file);
        to_utf16(full, path, size);
    }
    free(l.e);
    return doc != NULL;
}

/* ---------- settings ---------- */

/* a numeric setting of the data source: "<root>/.usersettings", lines "<setting id>=<value>" (missing: 0) */
int aaApi_GetNumericSetting(int settingId)
{
    char path[MAXP], key[32];
    props_t p;
    if (!root()) return 0;
    snprintf(path, sizeof path, "%s/.usersettings", root());
    props_read(path, &p);
    snprintf(key, sizeof key, "%d", settingId);
    return atoi(props_get(&p, key));
}

/* ---------- the object data store's classes: "<root>/.odsclasses", lines "<id>\t<parent id>\t<name>\t<EC class name>" ---------- */

typedef struct { int id, parent; char name[256], ecname[256]; } odsclass_t;
static odsclass_t g_classes[512];
static int g_class_count = -1;

static void load_classes(void)
{
    char path[MAXP], line[1024], text[256];
    FILE *f;
    g_class_count = 0;
    if (!root()) return;
    snprintf(path, sizeof path, "%s/.odsclasses", root());
    if (!(f = fopen(path, "r"))) return;
    while (g_class_count < 512 && fgets(line, sizeof line, f)) {
        odsclass_t *c = &g_classes[g_class_count];
        line[strcspn(line, "\r\n")] = 0;
        field(line, 1, text, sizeof text); c->id = atoi(text);
        field(line, 2, text, sizeof text); c->parent = atoi(text);
        field(line, 3, c->name, sizeof c->name);
        field(line, 4, c->ecname, sizeof c->ecname);
        if (c->id > 0) ++g_class_count;
    }
    fclose(f);
}

static odsclass_t *classes(int *count) { if (g_class_count < 0) load_classes(); *count = g_class_count; return g_classes; }

void *aaOApi_FindClassPtrById(int classId)
{
    int n;
    odsclass_t *c = classes(&n);
    for (int i = 0; i < n; ++i) if (c[i].id == classId) return &c[i];
    return NULL;
}

void *aaOApi_FindClassPtrByECName(const WCHAR *ecName)
{
    char name[256];
    int n;
    odsclass_t *c = classes(&n);
    utf16_to_utf8(ecName, name, sizeof name);
    for (int i = 0; i < n; ++i) if (!strcmp(c[i].ecname, name)) return &c[i];
    return NULL;
}

int aaOApi_GetClassId(void *odsClass) { return odsClass ? ((odsclass_t *)odsClass)->id : 0; }

static WCHAR g_class_text[256];
const WCHAR *aaOApi_GetClassECName(void *odsClass)
{
    if (!odsClass || !*((odsclass_t *)odsClass)->ecname) return NULL;
    to_utf16(((odsclass_t *)odsClass)->ecname, g_class_text, 256);
    return g_class_text;
}

/* the first class whose parent is the class given, and the next class after a child with the same parent */
void *aaOApi_HrchyGetFirstChildPtr(void *odsClass)
{
    int n;
    odsclass_t *c = classes(&n);
    if (!odsClass) return NULL;
    for (int i = 0; i < n; ++i) if (c[i].parent == ((odsclass_t *)odsClass)->id) return &c[i];
    return NULL;
}

void *aaOApi_HrchyGetNextSiblingPtr(void *odsClass)
{
    int n;
    odsclass_t *c = classes(&n), *me = odsClass;
    if (!me) return NULL;
    for (odsclass_t *next = me + 1; next < c + n; ++next) if (next->parent == me->parent) return next;
    return NULL;
}

/* ---------- changes: projects, documents, attributes, check-out and check-in ---------- */

static const char *user_name(void) { const char *u = getenv("DMS_USER"); return u && *u ? u : "user"; }


static int next_project_id(const list_t *l)
{
    int max = 0;
    for (int i = 0; i < l->n; ++i) if (l->e[i].is_project && l->e[i].id > max) max = l->e[i].id;
    return max + 1;
}

/* a new sub-folder of project parentId (0: the top level); returns its id, 0 on failure */
int aaApi_CreateProject(int parentId, const WCHAR *name, const WCHAR *description)
{
    list_t l = load();
    const entry_t *parent = parentId > 0 ? find_entry(&l, 1, 0, parentId) : NULL;
    char n[512], d[1024], path[MAXP], pf[MAXP], num[32];
    int id = next_project_id(&l);
    props_t p = { 0 };
    utf16_to_utf8(name, n, sizeof n);
    utf16_to_utf8(description, d, sizeof d);
    if (!root() || !*n || strchr(n, '/') || (parentId > 0 && !parent)) { free(l.e); return 0; }
    snprintf(path, sizeof path, "%s/%s", parent ? parent->folder : root(), n);
    free(l.e);
    if (mkdir(path, 0777)) return 0;
    snprintf(pf, sizeof pf, "%s/.project", path);
    snprintf(num, sizeof num, "%d", id);
    props_set(&p, "id", num);
    props_set(&p, "name", n);
    props_set(&p, "description", d);
    return props_write(pf, &p) ? id : 0;
}

/* changes a project's name and description (the folder keeps its name) */
int aaApi_ModifyProject(int projectId, const WCHAR *name, const WCHAR *description)
{
    list_t l = load();
    const entry_t *e = find_entry(&l, 1, 0, projectId);
    char pf[MAXP], text[1024];
    props_t p;
    if (!e) { free(l.e); return 0; }
    snprintf(pf, sizeof pf, "%s/.project", e->folder);
    free(l.e);
    props_read(pf, &p);
    if (name) { utf16_to_utf8(name, text, sizeof text); props_set(&p, "name", text); }
    if (description) { utf16_to_utf8(description, text, sizeof text); props_set(&p, "description", text); }
    return props_write(pf, &p);
}

static void remove_tree(const char *path)
{
    struct stat st;
    if (lstat(path, &st)) return;
    if (S_ISDIR(st.st_mode)) {
        DIR *d = opendir(path);
        struct dirent *de;
        char child[MAXP];
        while (d && (de = readdir(d))) {
            if (!strcmp(de->d_name, ".") || !strcmp(de->d_name, "..")) continue;
            snprintf(child, sizeof child, "%s/%s", path, de->d_name);
            remove_tree(child);
        }
        if (d) closedir(d);
        rmdir(path);
    } else unlink(path);
}

/* deletes an empty project (one without documents or sub-projects) */
int aaApi_DeleteProject(int projectId)
{
    list_t l = load();
    const entry_t *e = find_entry(&l, 1, 0, projectId);
    int ok = e != NULL;
    for (int i = 0; ok && i < l.n; ++i) if (l.e[i].parent == projectId && !(l.e[i].is_project && l.e[i].id == projectId)) ok = 0;
    if (ok) remove_tree(e->folder);
    free(l.e);
    return ok;
}

/* a new document of project projectId; its file a copy of localFile (NULL: an empty file); returns its id, 0 on failure */
int aaApi_CreateDocument(int projectId, const WCHAR *fileName, const WCHAR *name, const WCHAR *description, const WCHAR *localFile)
{
    list_t l = load();
    const entry_t *project = find_entry(&l, 1, 0, projectId);
    char f[512], n[512], d[1024], lf[MAXP], path[MAXP], docs[MAXP], pp[MAXP], num[32];
    int id = l.max_doc + 1;
    props_t p = { 0 };
    struct stat st;
    utf16_to_utf8(fileName, f, sizeof f);
    utf16_to_utf8(name, n, sizeof n);
    utf16_to_utf8(description, d, sizeof d);
    utf16_to_utf8(localFile, lf, sizeof lf);
    if (!project || !*f || strchr(f, '/')) { free(l.e); return 0; }
    snprintf(path, sizeof path, "%s/%s", project->folder, f);
    snprintf(docs, sizeof docs, "%s/.docs", project->folder);
    free(l.e);
    if (!stat(path, &st)) return 0;
    if (*lf) { if (!copy_file(lf, path)) return 0; }
    else { FILE *empty = fopen(path, "w"); if (!empty) return 0; fclose(empty); }
    mkdir(docs, 0777);
    snprintf(pp, sizeof pp, "%s/%s.props", docs, f);
    snprintf(num, sizeof num, "%d", id);
    props_set(&p, "id", num);
    props_set(&p, "name", *n ? n : f);
    props_set(&p, "description", d);
    props_set(&p, "state", "in");
    return props_write(pp, &p) ? id : 0;
}

static int doc_props(int projectId, int documentId, char *props, int size, char *file, int fsize)
{
    list_t l = load();
    const entry_t *e = find_entry(&l, 0, projectId, documentId);
    if (e) {
        snprintf(props, size, "%s/.docs/%s.props", e->folder, e->file);
        if (file) snprintf(file, fsize, "%s/%s", e->folder, e->file);
    }
    free(l.e);
    return e != NULL;
}

/* changes a document's name and description (NULL: unchanged) */
int aaApi_ModifyDocument(int projectId, int documentId, const WCHAR *name, const WCHAR *description)
{
    char pp[MAXP], text[1024];
    props_t p;
    if (!doc_props(projectId, documentId, pp, sizeof pp, NULL, 0)) return 0;
    props_read(pp, &p);
    if (name) { utf16_to_utf8(name, text, sizeof text); props_set(&p, "name", text); }
    if (description) { utf16_to_utf8(description, text, sizeof text); props_set(&p, "description", text); }
    return props_write(pp, &p);
}

/* deletes a document that nobody has checked out: its file and its properties */
int aaApi_DeleteDocument(int projectId, int documentId)
{
    char pp[MAXP], file[MAXP];
    props_t p;
    if (!doc_props(projectId, documentId, pp, sizeof pp, file, sizeof file)) return 0;
    props_read(pp, &p);
    if (!strcmp(props_get(&p, "state"), "out")) return 0;
    unlink(file);
    unlink(pp);
    return 1;
}

/* an attribute of a document ("attr.<name>" of its properties) */
const WCHAR *aaApi_GetDocumentAttribute(int projectId, int documentId, const WCHAR *attribute)
{
    static WCHAR value[1024];
    char pp[MAXP], key[300], a[256];
    props_t p;
    if (!doc_props(projectId, documentId, pp, sizeof pp, NULL, 0)) return NULL;
    props_read(pp, &p);
    utf16_to_utf8(attribute, a, sizeof a);
    snprintf(key, sizeof key, "attr.%s", a);
    to_utf16(props_get(&p, key), value, 1024);
    return value;
}

int aaApi_SetDocumentAttribute(int projectId, int documentId, const WCHAR *attribute, const WCHAR *text)
{
    char pp[MAXP], key[300], a[256], v[1024];
    props_t p;
    if (!doc_props(projectId, documentId, pp, sizeof pp, NULL, 0)) return 0;
    props_read(pp, &p);
    utf16_to_utf8(attribute, a, sizeof a);
    utf16_to_utf8(text, v, sizeof v);
    snprintf(key, sizeof key, "attr.%s", a);
    props_set(&p, key, v);
    return props_write(pp, &p);
}

/* checks a document out to the user signed in: its copy in directory workdir (path in outPath); fails where another
   user holds it */
int aaApi_CheckOutDocument(int projectId, int documentId, const WCHAR *workdir, WCHAR *outPath, int size)
{
    char pp[MAXP], local[MAXP];
    props_t p;
    if (!doc_props(projectId, documentId, pp, sizeof pp, NULL, 0)) return 0;
    props_read(pp, &p);
    if (!strcmp(props_get(&p, "state"), "out") && strcmp(props_get(&p, "outuser"), user_name())) return 0;
    if (!aaApi_CopyOutDocument(projectId, documentId, workdir, outPath, size)) return 0;
    utf16_to_utf8(outPath, local, sizeof local);
    props_set(&p, "state", "out");
    props_set(&p, "outuser", user_name());
    props_set(&p, "outpath", local);
    return props_write(pp, &p);
}

/* sends the local copy's content back (localFile NULL: the copy at the path of the check-out; empty: none) and, with
   release, checks it in */
int aaApi_CheckInDocument(int projectId, int documentId, const WCHAR *localFile, int release)
{
    char pp[MAXP], file[MAXP], lf[MAXP];
    props_t p;
    if (!doc_props(projectId, documentId, pp, sizeof pp, file, sizeof file)) return 0;
    props_read(pp, &p);
    if (strcmp(props_get(&p, "state"), "out") || strcmp(props_get(&p, "outuser"), user_name())) return 0;
    if (localFile) utf16_to_utf8(localFile, lf, sizeof lf);
    else snprintf(lf, sizeof lf, "%s", props_get(&p, "outpath"));
    if (*lf && strcmp(lf, file) && !copy_file(lf, file)) return 0;
    if (release) { props_set(&p, "state", "in"); props_set(&p, "outuser", ""); props_set(&p, "outpath", ""); }
    return props_write(pp, &p);
}

/* removes a document's file from the data source (the document stays, with an empty file) */
int aaApi_RemoveDocumentFile(int projectId, int documentId)
{
    char pp[MAXP], file[MAXP];
    FILE *f;
    if (!doc_props(projectId, documentId, pp, sizeof pp, file, sizeof file)) return 0;
    f = fopen(file, "w");
    return f && fclose(f) == 0;
}

/* replaces the row of table "<root>/.<name>" that starts with key (fields before it), appends line where there is
   none; a NULL line deletes the row */
int aaApi_TableReplaceRow(const WCHAR *name, const WCHAR *key, const WCHAR *line)
{
    char table[256], k[1024], l[4096], path[MAXP], tmp[MAXP], row[4096];
    FILE *in, *out;
    int replaced = 0;
    utf16_to_utf8(name, table, sizeof table);
    utf16_to_utf8(key, k, sizeof k);
    utf16_to_utf8(line, l, sizeof l);
    if (!root() || !*table || strchr(table, '/') || !*k) return 0;
    snprintf(path, sizeof path, "%s/.%s", root(), table);
    snprintf(tmp, sizeof tmp, "%s.tmp", path);
    if (!(out = fopen(tmp, "w"))) return 0;
    if ((in = fopen(path, "r"))) {
        while (fgets(row, sizeof row, in)) {
            row[strcspn(row, "\r\n")] = 0;
            if (!strncmp(row, k, strlen(k)) && (row[strlen(k)] == '\t' || row[strlen(k)] == 0)) {
                if (line && !replaced) fprintf(out, "%s\n", l);
                replaced = 1;
            } else if (*row) fprintf(out, "%s\n", row);
        }
        fclose(in);
    }
    if (line && !replaced) fprintf(out, "%s\n", l);
    if (fclose(out) || rename(tmp, path)) return 0;
    return line ? 1 : replaced;
}

/* the rows of table "<root>/.<name>" that pass a filter: "<column>=<value>,<value>;<column>=..." (every listed column
   must hold one of its values; NULL or empty: all rows), or any of several such filters separated by '|' */
void *aaApi_SelectTableFiltered(const WCHAR *name, const WCHAR *filter)
{
    buffer_t *b = aaApi_SelectTable(name);
    char spec[4096], value[1024];
    int kept = 0;
    utf16_to_utf8(filter, spec, sizeof spec);
    if (!*spec) return b;
    for (int i = 0; i < b->n; ++i) {
        int pass = 0;
        char copy_spec[4096], *alternative, *clause, *save0 = NULL, *save = NULL;
        snprintf(copy_spec, sizeof copy_spec, "%s", spec);
        for (alternative = strtok_r(copy_spec, "|", &save0); alternative && !pass; alternative = strtok_r(NULL, "|", &save0)) {
            pass = 1;
            for (clause = strtok_r(alternative, ";", &save); clause && pass; clause = strtok_r(NULL, ";", &save)) {
                char *eq = strchr(clause, '='), *v, *save2 = NULL;
                int any = 0;
                if (!eq) continue;
                *eq = 0;
                field(b->lines[i], atoi(clause), value, sizeof value);
                for (v = strtok_r(eq + 1, ",", &save2); v; v = strtok_r(NULL, ",", &save2))
                    if (!strcmp(v, value)) any = 1;
                pass = any;
            }
        }
        if (pass) b->lines[kept++] = b->lines[i];
        else free(b->lines[i]);
    }
    b->n = kept;
    return b;
}

/* sets a numeric setting of the data source ("<root>/.usersettings") */
int aaApi_SetNumericSetting(int settingId, int value)
{
    char path[MAXP], key[32], num[32];
    props_t p;
    if (!root()) return 0;
    snprintf(path, sizeof path, "%s/.usersettings", root());
    props_read(path, &p);
    snprintf(key, sizeof key, "%d", settingId);
    snprintf(num, sizeof num, "%d", value);
    props_set(&p, key, num);
    return props_write(path, &p);
}

/* changes the password of the user signed in: "<root>/.passwords", lines "<user>=<password>"; the old one must fit
   where one is set */
int aaApi_ChangeUserPassword(const WCHAR *oldPassword, const WCHAR *newPassword)
{
    char path[MAXP], o[256], n[256];
    props_t p;
    if (!root()) return 0;
    snprintf(path, sizeof path, "%s/.passwords", root());
    props_read(path, &p);
    utf16_to_utf8(oldPassword, o, sizeof o);
    utf16_to_utf8(newPassword, n, sizeof n);
    if (strcmp(props_get(&p, user_name()), o)) return 0;
    props_set(&p, user_name(), n);
    return props_write(path, &p);
}

/* a text setting of the data source ("<root>/.usersettings", "<setting id>=<text>"); empty where unset */
int aaApi_GetStringSetting(int settingId, WCHAR *out, int size)
{
    char path[MAXP], key[32];
    props_t p;
    if (!root() || !out) return 0;
    snprintf(path, sizeof path, "%s/.usersettings", root());
    props_read(path, &p);
    snprintf(key, sizeof key, "%d", settingId);
    to_utf16(props_get(&p, key), out, size);
    return 1;
}

/* ---------- spatial: the data source's type ("<root>/.usersettings" setting 300: 1 spatial, 2 extended) ---------- */

/* the data source's spatial type: 0 where it is not spatially enabled */
int aaApi_GetDatasourceSpatialType(void) { return aaApi_GetNumericSetting(300); }

/* the data source's picture of a name: "<root>/.icons/<name>.png" (its path in out; 0 where there is none) */
int aaApi_GetIconFile(const WCHAR *name, WCHAR *out, int size)
{
    char n[256], path[MAXP];
    struct stat st;
    utf16_to_utf8(name, n, sizeof n);
    if (!root() || !*n || strchr(n, '/')) return 0;
    snprintf(path, sizeof path, "%s/.icons/%s.png", root(), n);
    if (stat(path, &st)) return 0;
    to_utf16(path, out, size);
    return 1;
}
