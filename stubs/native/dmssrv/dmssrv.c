/*
 * Stand-in for the DMS server's API (the aaApi_* and dmsChklSet* functions that the server extension 109 calls), over
 * the same folder-tree data source as the client's stand-in (stubs/native/dmscli): root $DMS_DATASOURCE; every folder
 * is a project (".project": id=, name=, description=), every other file a document whose properties stand in
 * <folder>/.docs/<file>.props (id=, name=, description=, version=, versionno=, original=, state=, outuser=).
 * GUIDs are made from the ids as dmscli makes them. Local copies go below $DMS_WORKDIR (default $HOME/dms_work).
 * Strings are UTF-16. Only the functions that built code calls.
 */
#include <dirent.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

typedef uint16_t WCHAR;
typedef struct { uint32_t d1; uint16_t d2, d3; uint8_t d4[8]; } GUID;
#define MAXP 4096

/* the columns of the project and document buffers (the server extension's schema names them) */
enum { COL_ID = 1, COL_PROJECT = 2, COL_GUID = 3, COL_NAME = 5, COL_DESC = 6, COL_FILE = 8, COL_VERSION = 9,
       COL_VERSIONNO = 10, COL_ORIGINAL = 11, COL_STATE = 12, COL_OUTUSER = 13, COL_PARENT = 22 };

static const char *root(void) { const char *r = getenv("DMS_DATASOURCE"); return r && *r ? r : NULL; }

static void to_utf8(const WCHAR *in, char *out, int size)
{
    int n = 0;
    out[0] = 0;
    if (!in) return;
    for (; *in && n < size - 4; ++in) {
        uint32_t c = *in;
        if (c >= 0xD800 && c < 0xDC00 && in[1] >= 0xDC00 && in[1] < 0xE000) { c = 0x10000 + ((c - 0xD800) << 10) + (in[1] - 0xDC00); ++in; }
        if (c < 0x80) out[n++] = (char)c;
        else if (c < 0x800) { out[n++] = (char)(0xC0 | c >> 6); out[n++] = (char)(0x80 | (c & 0x3F)); }
        else if (c < 0x10000) { out[n++] = (char)(0xE0 | c >> 12); out[n++] = (char)(0x80 | ((c >> 6) & 0x3F)); out[n++] = (char)(0x80 | (c & 0x3F)); }
        else { out[n++] = (char)(0xF0 | c >> 18); out[n++] = (char)(0x80 | ((c >> 12) & 0x3F)); out[n++] = (char)(0x80 | ((c >> 6) & 0x3F)); out[n++] = (char)(0x80 | (c & 0x3F)); }
    }
    out[n] = 0;
}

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

/* ---------- key=value files ---------- */

typedef struct { int n; char key[64][128]; char val[64][1024]; } kv_t;

static void kv_read(const char *path, kv_t *p)
{
    char line[1200];
    FILE *f = fopen(path, "r");
    p->n = 0;
    if (!f) return;
    while (p->n < 64 && fgets(line, sizeof line, f)) {
        char *eq = strchr(line, '=');
        line[strcspn(line, "\r\n")] = 0;
        if (!eq || eq == line) continue;
        *eq = 0;
        snprintf(p->key[p->n], sizeof p->key[0], "%s", line);
        snprintf(p->val[p->n], sizeof p->val[0], "%s", eq + 1);
        p->n++;
    }
    fclose(f);
}

static const char *kv_get(const kv_t *p, const char *key)
{
    for (int i = 0; i < p->n; ++i)
        if (!strcmp(p->key[i], key)) return p->val[i];
    return "";
}

static void kv_set(kv_t *p, const char *key, const char *val)
{
    int i = 0;
    while (i < p->n && strcmp(p->key[i], key)) ++i;
    if (i == p->n) { if (p->n == 64) return; snprintf(p->key[p->n++], sizeof p->key[0], "%s", key); }
    snprintf(p->val[i], sizeof p->val[0], "%s", val);
}

static int kv_write(const char *path, const kv_t *p)
{
    FILE *f = fopen(path, "w");
    if (!f) return 0;
    for (int i = 0; i < p->n; ++i) fprintf(f, "%s=%s\n", p->key[i], p->val[i]);
    return fclose(f) == 0;
}

/* ---------- the data source ---------- */

typedef struct {
    int is_project, id, project_id, parent, original, versionno;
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
        kv_t p;
        entry_t e;
        if (de->d_name[0] == '.') continue;
        snprintf(path, sizeof path, "%s/%s", folder, de->d_name);
        if (stat(path, &st)) continue;
        memset(&e, 0, sizeof e);
        if (S_ISDIR(st.st_mode)) {
            snprintf(pf, sizeof pf, "%s/.project", path);
            kv_read(pf, &p);
            e.is_project = 1;
            e.id = e.project_id = atoi(kv_get(&p, "id"));
            e.parent = project_id;
            snprintf(e.folder, sizeof e.folder, "%s", path);
            snprintf(e.name, sizeof e.name, "%s", *kv_get(&p, "name") ? kv_get(&p, "name") : de->d_name);
            snprintf(e.desc, sizeof e.desc, "%s", kv_get(&p, "description"));
            if (e.id > 0) add(l, &e);
            walk(l, path, e.id);
        } else if (project_id > 0) {
            snprintf(pf, sizeof pf, "%s/.docs/%s.props", folder, de->d_name);
            kv_read(pf, &p);
            e.id = atoi(kv_get(&p, "id"));
            e.project_id = e.parent = project_id;
            e.original = atoi(kv_get(&p, "original"));
            e.versionno = atoi(kv_get(&p, "versionno"));
            snprintf(e.folder, sizeof e.folder, "%s", folder);
            snprintf(e.file, sizeof e.file, "%s", de->d_name);
            snprintf(e.name, sizeof e.name, "%s", *kv_get(&p, "name") ? kv_get(&p, "name") : de->d_name);
            snprintf(e.desc, sizeof e.desc, "%s", kv_get(&p, "description"));
            snprintf(e.version, sizeof e.version, "%s", kv_get(&p, "version"));
            snprintf(e.state, sizeof e.state, "%s", *kv_get(&p, "state") ? kv_get(&p, "state") : "in");
            snprintf(e.outuser, sizeof e.outuser, "%s", kv_get(&p, "outuser"));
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
intptr_t aaApi_Login(const WCHAR *datasource, const WCHAR *user, const WCHAR *password)
{
    char ds[MAXP];
    const char *r = root(), *base;
    struct stat st;
    (void)user; (void)password;
    if (!r || stat(r, &st) || !S_ISDIR(st.st_mode)) return 0;
    to_utf8(datasource, ds, sizeof ds);
    base = strrchr(r, '/') ? strrchr(r, '/') + 1 : r;
    if (*ds && strcmp(ds, r) && strcmp(ds, base)) return 0;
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

typedef struct { int n; entry_t *rows; WCHAR text[MAXP]; GUID guid; } buffer_t;

static buffer_t *select_rows(int is_project, int parent, int id)
{
    list_t l = load();
    buffer_t *b = calloc(1, sizeof *b);
    b->rows = malloc(sizeof(entry_t) * (l.n ? l.n : 1));
    for (int i = 0; i < l.n; ++i) {
        const entry_t *e = &l.e[i];
        if (e->is_project != is_project) continue;
        if (id > 0 ? e->id == id && (is_project || e->project_id == parent) : e->parent == parent) b->rows[b->n++] = *e;
    }
    free(l.e);
    return b;
}

/* the sub-projects of project parentId (0: the top level), or only project projectId when it is above 0 */
void *aaApi_SelectProjectDataBuffer(int parentId, int projectId) { return select_rows(1, parentId, projectId); }

/* the documents of project projectId, or only document documentId when it is above 0 */
void *aaApi_SelectDocumentDataBuffer(int projectId, int documentId) { return select_rows(0, projectId, documentId); }

int aaApi_DmsDataBufferGetCount(void *buffer) { return buffer ? ((buffer_t *)buffer)->n : -1; }

int aaApi_DmsDataBufferGetNumericProperty(void *buffer, int propertyId, int index)
{
    buffer_t *b = buffer;
    if (!b || index < 0 || index >= b->n) return 0;
    switch (propertyId) {
    case COL_ID: return b->rows[index].id;
    case COL_PROJECT: return b->rows[index].project_id;
    case COL_PARENT: return b->rows[index].parent;
    case COL_VERSIONNO: return b->rows[index].versionno;
    case COL_ORIGINAL: return b->rows[index].original;
    default: return 0;
    }
}

const WCHAR *aaApi_DmsDataBufferGetStringProperty(void *buffer, int propertyId, int index)
{
    buffer_t *b = buffer;
    const char *s = NULL;
    if (!b || index < 0 || index >= b->n) return NULL;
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
    if (!b || index < 0 || index >= b->n || propertyId != COL_GUID) return NULL;
    b->guid = guid_of(&b->rows[index]);
    return &b->guid;
}

void aaApi_DmsDataBufferFree(void *buffer)
{
    if (!buffer) return;
    free(((buffer_t *)buffer)->rows);
    free(buffer);
}

/* ---------- files ---------- */

static void make_dirs(const char *file)
{
    char dir[MAXP];
    snprintf(dir, sizeof dir, "%s", file);
    for (char *p = dir + 1; *p; ++p)
        if (*p == '/') { *p = 0; mkdir(dir, 0777); *p = '/'; }
}

static int copy(const char *from, const char *to)
{
    char buf[65536];
    size_t n;
    FILE *in = fopen(from, "rb"), *out;
    if (!in) return 0;
    make_dirs(to);
    out = fopen(to, "wb");
    if (!out) { fclose(in); return 0; }
    while ((n = fread(buf, 1, sizeof buf, in)) > 0) fwrite(buf, 1, n, out);
    fclose(in);
    return fclose(out) == 0;
}

/* copies a document's file into directory workdir (NULL: $DMS_WORKDIR below the folder's path); its path in outPath */
int aaApi_CopyOutDocument(int projectId, int documentId, const WCHAR *workdir, WCHAR *outPath, int size)
{
    list_t l = load();
    const entry_t *doc = find_entry(&l, 0, projectId, documentId);
    char from[MAXP], to[MAXP], dir[MAXP];
    int ok;
    if (!doc) { free(l.e); return 0; }
    to_utf8(workdir, dir, sizeof dir);
    snprintf(from, sizeof from, "%s/%s", doc->folder, doc->file);
    if (*dir) snprintf(to, sizeof to, "%s/%s", dir, doc->file);
    else {
        const char *w = getenv("DMS_WORKDIR");
        snprintf(to, sizeof to, "%s%s/%s", w && *w ? w : getenv("HOME") ? getenv("HOME") : "/tmp",
                 w && *w ? doc->folder + strlen(root()) : "/dms_work", doc->file);
    }
    free(l.e);
    ok = copy(from, to);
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
    kv_t p = { 0 };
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
    kv_set(&p, "name", doc->name);
    kv_set(&p, "description", doc->desc);
    free(l.e);
    if (!stat(to, &st) || !copy(from, to)) return 0;
    snprintf(num, sizeof num, "%d", id);
    kv_set(&p, "id", num);
    kv_set(&p, "state", "in");
    to_utf8(version, num, sizeof num);
    kv_set(&p, "version", num);
    snprintf(num, sizeof num, "%d", original);
    kv_set(&p, "original", num);
    snprintf(num, sizeof num, "%d", versionno + 1);
    kv_set(&p, "versionno", num);
    return kv_write(pp, &p) ? id : 0;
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
    to_utf8(localPath, path, sizeof path);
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
    if (w && *w && !strncmp(dir, w, strlen(w))) dir += strlen(w);
    while (*dir == '/') ++dir;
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
