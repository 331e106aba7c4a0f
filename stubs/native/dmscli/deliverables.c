/*
 * Stand-in for more of dmscli, the DMS client's API (added by H12 for Bentley.Deliverables.Storage): the functions
 * that the package import's document storage calls, over the same folder-tree data source as dmscli.c
 * ($DMS_DATASOURCE; project folders with ".project", document properties in ".docs/<file>.props").
 *   - document data buffers: the selected documents with their properties (ids, name, file name, version,
 *     GUIDs as dmscli.c makes them, final status, the user who has it out); a version of a document keeps
 *     "original=<id>" in its props;
 *   - new projects (sub-folders), new documents and new versions (a copy of the given file);
 *   - applications and departments: "<root>/.applications" and "<root>/.departments", lines "id=name";
 *   - the user's numeric settings: "<root>/.usersettings", lines "<setting id>=<value>" (missing: 0);
 *   - progress controls: handles that count the objects they were reset for.
 * Strings are UTF-16. Only the functions that built code calls.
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

/* property ids of the document data buffer */
enum { DB_ID = 1, DB_VERSIONNO = 2, DB_OUT_TO_USER = 6, DB_ORIGINAL = 18, DB_IS_OUT_TO_ME = 19, DB_NAME = 20, DB_FILENAME = 21, DB_VERSION = 23, DB_PROJECT = 29,
       DB_FINAL = 35, DB_GUID = 47, DB_ORIGINAL_GUID = 49 };

static const char *root(void) { const char *r = getenv("DMS_DATASOURCE"); return (r && *r) ? r : NULL; }

static void to_utf16(const char *in, WCHAR *out, int size)
{
    int n = 0;
    const unsigned char *s = (const unsigned char *)in;
    while (*s && n < size - 1) {
        uint32_t c = *s++;
        if (c >= 0xF0) { c = ((c & 7) << 18) | ((s[0] & 0x3F) << 12) | ((s[1] & 0x3F) << 6) | (s[2] & 0x3F); s += 3; }
        else if (c >= 0xE0) { c = ((c & 0xF) << 12) | ((s[0] & 0x3F) << 6) | (s[1] & 0x3F); s += 2; }
        else if (c >= 0xC0) { c = ((c & 0x1F) << 6) | (s[0] & 0x3F); s += 1; }
        if (c >= 0x10000 && n < size - 2) { c -= 0x10000; out[n++] = (WCHAR)(0xD800 + (c >> 10)); out[n++] = (WCHAR)(0xDC00 + (c & 0x3FF)); }
        else out[n++] = (WCHAR)c;
    }
    out[n] = 0;
}

/* ---------- the data source ---------- */

typedef struct { int is_project, id, project_id, original, versionno, final; char folder[MAXP], file[512], name[512], version[128], outuser[128]; } entry_t;
typedef struct { int n, cap, max_doc, max_project; entry_t *e; } list_t;

static void add(list_t *l, const entry_t *e)
{
    if (l->n == l->cap) { l->cap = l->cap ? l->cap * 2 : 64; l->e = realloc(l->e, sizeof(entry_t) * l->cap); }
    l->e[l->n++] = *e;
    if (e->is_project && e->id > l->max_project) l->max_project = e->id;
    if (!e->is_project && e->id > l->max_doc) l->max_doc = e->id;
}

static void walk(list_t *l, const char *folder, int project_id)
{
    char path[MAXP];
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
            char pf[MAXP];
            snprintf(pf, sizeof pf, "%s/.project", path);
            props_read(pf, &p);
            e.is_project = 1;
            e.id = e.project_id = atoi(props_get(&p, "id"));
            snprintf(e.folder, sizeof e.folder, "%s", path);
            snprintf(e.name, sizeof e.name, "%s", *props_get(&p, "name") ? props_get(&p, "name") : de->d_name);
            if (e.id > 0) add(l, &e);
            walk(l, path, e.id);
        } else if (project_id > 0) {
            char pp[MAXP];
            snprintf(pp, sizeof pp, "%s/.docs/%s.props", folder, de->d_name);
            props_read(pp, &p);
            e.id = atoi(props_get(&p, "id"));
            e.project_id = project_id;
            e.original = atoi(props_get(&p, "original"));
            e.versionno = atoi(props_get(&p, "versionno"));
            e.final = atoi(props_get(&p, "final"));
            snprintf(e.folder, sizeof e.folder, "%s", folder);
            snprintf(e.file, sizeof e.file, "%s", de->d_name);
            snprintf(e.name, sizeof e.name, "%s", *props_get(&p, "name") ? props_get(&p, "name") : de->d_name);
            snprintf(e.version, sizeof e.version, "%s", props_get(&p, "version"));
            if (!strcmp(props_get(&p, "state"), "out")) snprintf(e.outuser, sizeof e.outuser, "%s", props_get(&p, "outuser"));
            if (e.id > 0) add(l, &e);
        }
    }
    closedir(d);
}

static list_t load(void)
{
    list_t l = { 0, 0, 0, 0, NULL };
    if (root()) walk(&l, root(), 0);
    return l;
}

static const entry_t *find_entry(const list_t *l, int is_project, int project_id, int id)
{
    for (int i = 0; i < l->n; ++i)
        if (l->e[i].is_project == is_project && l->e[i].id == id && (is_project || l->e[i].project_id == project_id)) return &l->e[i];
    return NULL;
}

/* a document's GUID, as dmscli.c makes it: Data1 = its id (a document keeps it when it moves), Data4 = "DMSDOC" */
static GUID doc_guid(int id)
{
    GUID g;
    memset(&g, 0, sizeof g);
    if (id <= 0) return g;
    g.d1 = (uint32_t)id;
    memcpy(g.d4, "DMSDOC", 6);
    return g;
}

/* a user's id, as dmscli.c makes it from the user name (0: none) */
static int user_number(const char *name)
{
    uint32_t h = 5381;
    if (!name || !*name) return 0;
    while (*name) h = h * 33 + (unsigned char)*name++;
    return (int)(h % 2000000000u) + 1;
}

static const char *user(void) { const char *u = getenv("DMS_USER"); return (u && *u) ? u : "user"; }

/* ---------- document data buffers ----------
   (aaApi_DmsDataBuffer* in api.c hand the buffers made here to the deliverables_DmsDataBuffer* functions) */

typedef struct { int n; entry_t *rows; WCHAR text[MAXP]; GUID guid; } buffer_t;

static buffer_t *buffer_of(const list_t *l, int (*match)(const entry_t *, const void *), const void *arg)
{
    buffer_t *b = calloc(1, sizeof *b);
    b->rows = malloc(sizeof(entry_t) * (l->n ? l->n : 1));
    for (int i = 0; i < l->n; ++i)
        if (!l->e[i].is_project && match(&l->e[i], arg)) b->rows[b->n++] = l->e[i];
    return b;
}

static int match_project_doc(const entry_t *e, const void *arg)
{
    const int *a = arg;
    return e->project_id == a[0] && (a[1] <= 0 || e->id == a[1]);
}


/* the documents of a project (documentId <= 0: all of them) */
void *aaApi_SelectDocumentDataBuffer(int projectId, int documentId)
{
    list_t l = load();
    int arg[2] = { projectId, documentId };
    buffer_t *b = buffer_of(&l, match_project_doc, arg);
    free(l.e);
    return b;
}

/* (the document by GUID: aaApi_GUIDSelectDocumentDataBuffer in api.c, whose buffers answer these property ids too) */

/* all versions of a document: the original and the documents whose "original" is it */
void *aaApi_SelectDocumentDataBufferVersions(int projectId, int documentId)
{
    list_t l = load();
    const entry_t *doc = find_entry(&l, 0, projectId, documentId);
    int original = doc ? (doc->original > 0 ? doc->original : doc->id) : -1;
    buffer_t *b = calloc(1, sizeof *b);
    b->rows = malloc(sizeof(entry_t) * (l.n ? l.n : 1));
    for (int i = 0; i < l.n; ++i)
        if (!l.e[i].is_project && (l.e[i].id == original || l.e[i].original == original)) b->rows[b->n++] = l.e[i];
    free(l.e);
    return b;
}

int deliverables_DmsDataBufferGetCount(void *buffer)
{
    return buffer ? ((buffer_t *)buffer)->n : -1;
}

int deliverables_DmsDataBufferGetNumericProperty(void *buffer, int propertyId, int index)
{
    buffer_t *b = buffer;
    if (!b || index < 0 || index >= b->n) return 0;
    switch (propertyId) {
    case DB_ID: return b->rows[index].id;
    case DB_VERSIONNO: return b->rows[index].versionno;
    case DB_ORIGINAL: return b->rows[index].original;
    case DB_PROJECT: return b->rows[index].project_id;
    case DB_FINAL: return b->rows[index].final;
    case DB_OUT_TO_USER: return user_number(b->rows[index].outuser);
    case DB_IS_OUT_TO_ME: return *b->rows[index].outuser && !strcmp(b->rows[index].outuser, user());
    default: return 0;
    }
}

const WCHAR *deliverables_DmsDataBufferGetStringProperty(void *buffer, int propertyId, int index)
{
    buffer_t *b = buffer;
    const char *s = "";
    if (!b) return NULL;
    if (index >= 0 && index < b->n) {
        if (propertyId == DB_NAME) s = b->rows[index].name;
        else if (propertyId == DB_FILENAME) s = b->rows[index].file;
        else if (propertyId == DB_VERSION) s = b->rows[index].version;
    }
    to_utf16(s, b->text, MAXP);
    return b->text;
}

const GUID *deliverables_DmsDataBufferGetGuidProperty(void *buffer, int propertyId, int index)
{
    buffer_t *b = buffer;
    if (!b || index < 0 || index >= b->n) return NULL;
    if (propertyId == DB_GUID) b->guid = doc_guid(b->rows[index].id);
    else if (propertyId == DB_ORIGINAL_GUID) b->guid = doc_guid(b->rows[index].original);
    else return NULL;
    return &b->guid;
}

void deliverables_DmsDataBufferFree(void *buffer)
{
    if (!buffer) return;
    free(((buffer_t *)buffer)->rows);
    free(buffer);
}

/* ---------- new projects, documents and versions ---------- */

/* the sub-folder name of project parentId (parentId 0: the root), made where it is missing; returns its id, 0 on failure */
int aaApi_CreateSubProject(int parentId, const WCHAR *name)
{
    list_t l = load();
    const entry_t *parent = parentId > 0 ? find_entry(&l, 1, 0, parentId) : NULL;
    char uname[512], path[MAXP], pf[MAXP], num[32];
    int id = l.max_project + 1;
    props_t p = { 0 };
    if ((parentId > 0 && !parent) || !root() || !name || !*name) { free(l.e); return 0; }
    utf16_to_utf8(name, uname, sizeof uname);
    snprintf(path, sizeof path, "%s/%s", parent ? parent->folder : root(), uname);
    for (int i = 0; i < l.n; ++i)
        if (l.e[i].is_project && !strcmp(l.e[i].folder, path)) { id = l.e[i].id; free(l.e); return id; }
    free(l.e);
    if (mkdir(path, 0777)) return 0;
    snprintf(pf, sizeof pf, "%s/.project", path);
    snprintf(num, sizeof num, "%d", id);
    props_set(&p, "id", num);
    props_set(&p, "name", uname);
    return props_write(pf, &p) ? id : 0;
}

static int copy(const char *from, const char *to)
{
    char buf[65536];
    size_t n;
    FILE *in = fopen(from, "rb"), *out;
    if (!in) return 0;
    out = fopen(to, "wb");
    if (!out) { fclose(in); return 0; }
    while ((n = fread(buf, 1, sizeof buf, in)) > 0) fwrite(buf, 1, n, out);
    fclose(in);
    return fclose(out) == 0;
}

static int create_doc(int projectId, const char *file, const char *name, const char *version, const char *localFile, int original, int versionno)
{
    list_t l = load();
    const entry_t *project = find_entry(&l, 1, 0, projectId);
    char path[MAXP], docs[MAXP], pp[MAXP], num[32];
    int id = l.max_doc + 1;
    props_t p = { 0 };
    struct stat st;
    if (!project || !*file) { free(l.e); return 0; }
    snprintf(path, sizeof path, "%s/%s", project->folder, file);
    snprintf(docs, sizeof docs, "%s/.docs", project->folder);
    free(l.e);
    if (!stat(path, &st) || !copy(localFile, path)) return 0;
    mkdir(docs, 0777);
    snprintf(pp, sizeof pp, "%s/%s.props", docs, file);
    snprintf(num, sizeof num, "%d", id);
    props_set(&p, "id", num);
    props_set(&p, "state", "in");
    if (*name) props_set(&p, "name", name);
    props_set(&p, "version", version);
    if (original > 0) { snprintf(num, sizeof num, "%d", original); props_set(&p, "original", num); }
    snprintf(num, sizeof num, "%d", versionno);
    props_set(&p, "versionno", num);
    return props_write(pp, &p) ? id : 0;
}

/* a new document in project projectId from localFile; returns its id, 0 on failure (the file name is taken) */
int aaApi_CreateDocumentFromFile(int projectId, const WCHAR *fileName, const WCHAR *name, const WCHAR *version, const WCHAR *localFile)
{
    char f[512], n[512], v[128], lf[MAXP];
    utf16_to_utf8(fileName, f, sizeof f);
    utf16_to_utf8(name, n, sizeof n);
    utf16_to_utf8(version, v, sizeof v);
    utf16_to_utf8(localFile, lf, sizeof lf);
    return create_doc(projectId, f, n, v, lf, 0, 0);
}

/* a new version of document documentId from localFile (NULL: a copy of the document's file), its file named like the
   document's with the version number as a suffix */
int aaApi_NewDocumentVersionFromFile(int projectId, int documentId, const WCHAR *version, const WCHAR *localFile)
{
    list_t l = load();
    const entry_t *doc = find_entry(&l, 0, projectId, documentId);
    char v[128], lf[MAXP], file[512], name[512], *dot;
    int original, versionno = 0, id;
    if (!doc) { free(l.e); return 0; }
    original = doc->original > 0 ? doc->original : doc->id;
    for (int i = 0; i < l.n; ++i)
        if (!l.e[i].is_project && (l.e[i].id == original || l.e[i].original == original) && l.e[i].versionno > versionno) versionno = l.e[i].versionno;
    utf16_to_utf8(version, v, sizeof v);
    if (localFile) utf16_to_utf8(localFile, lf, sizeof lf);
    else snprintf(lf, sizeof lf, "%s/%s", doc->folder, doc->file);
    snprintf(name, sizeof name, "%s", doc->name);
    snprintf(file, sizeof file, "%s", doc->file);
    dot = strrchr(file, '.');
    {
        char ext[128] = "";
        if (dot) { snprintf(ext, sizeof ext, "%s", dot); *dot = 0; }
        snprintf(file + strlen(file), sizeof file - strlen(file), " (%d)%s", versionno + 1, ext);
    }
    free(l.e);
    id = create_doc(projectId, file, name, v, lf, original, versionno + 1);
    return id;
}

/* replaces the file of a document with a copy of localFile */
BOOL aaApi_ChangeDocumentFile(int projectId, int documentId, const WCHAR *localFile)
{
    list_t l = load();
    const entry_t *doc = find_entry(&l, 0, projectId, documentId);
    char path[MAXP], lf[MAXP];
    if (!doc) { free(l.e); return 0; }
    snprintf(path, sizeof path, "%s/%s", doc->folder, doc->file);
    free(l.e);
    utf16_to_utf8(localFile, lf, sizeof lf);
    return copy(lf, path);
}

/* sets or clears the final status of a document */
BOOL aaApi_SetDocumentFinalStatus(int projectId, int documentId, int set, intptr_t comment)
{
    list_t l = load();
    const entry_t *doc = find_entry(&l, 0, projectId, documentId);
    char pp[MAXP];
    props_t p;
    (void)comment;
    if (!doc) { free(l.e); return 0; }
    snprintf(pp, sizeof pp, "%s/.docs/%s.props", doc->folder, doc->file);
    free(l.e);
    props_read(pp, &p);
    props_set(&p, "final", set ? "1" : "0");
    return props_write(pp, &p);
}

/* ---------- applications, departments, settings ---------- */

static props_t g_applications, g_departments;
static WCHAR g_text[1024];

static int select_list(const char *file, props_t *into)
{
    char path[MAXP];
    into->n = 0;
    if (!root()) return 0;
    snprintf(path, sizeof path, "%s/%s", root(), file);
    props_read(path, into);
    return into->n;
}

int aaApi_SelectAllApplications(void) { return select_list(".applications", &g_applications); }
int aaApi_GetApplicationId(int index) { return index >= 0 && index < g_applications.n ? atoi(g_applications.key[index]) : 0; }
const WCHAR *aaApi_GetApplicationStringProperty(int propertyId, int index)
{
    (void)propertyId;
    to_utf16(index >= 0 && index < g_applications.n ? g_applications.val[index] : "", g_text, 1024);
    return g_text;
}

int aaApi_SelectAllDepartments(void) { return select_list(".departments", &g_departments); }
int aaApi_GetDepartmentId(int index) { return index >= 0 && index < g_departments.n ? atoi(g_departments.key[index]) : 0; }
const WCHAR *aaApi_GetDepartmentStringProperty(int propertyId, int index)
{
    (void)propertyId;
    to_utf16(index >= 0 && index < g_departments.n ? g_departments.val[index] : "", g_text, 1024);
    return g_text;
}

int aaApi_GetUserNumericSetting(int settingId)
{
    props_t p;
    char key[32];
    if (!select_list(".usersettings", &p)) return 0;
    snprintf(key, sizeof key, "%d", settingId);
    return atoi(props_get(&p, key));
}

/* ---------- progress controls ---------- */

typedef struct { int objects; } progress_t;

void *aaApi_ProgressControlCreate(void *parameters) { (void)parameters; return calloc(1, sizeof(progress_t)); }
void aaApi_ProgressControlResetForNextObject(void *progress) { if (progress) ((progress_t *)progress)->objects++; }
void aaApi_ProgressControlDestroy(void *progress) { free(progress); }
