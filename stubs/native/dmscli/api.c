/*
 * Stand-in for more of dmscli, the DMS client's document API: the functions the managed API (085, assembly DMS)
 * calls for sign-in, data buffers of data sources, projects and documents, ids and GUIDs, fetching, creating,
 * changing, moving and deleting documents, creating and changing projects, monikers, documents' attributes (their
 * "attr.<name>=" properties, as records of one attribute table), a master document's references (its props' lines
 * "ref.<element id>=<document id>", as idodmacl writes them), users, and the server's version that the WCF
 * transport (069) asks for; beside dmscli.c and datasource.c, over the same folder-tree data source
 * (root $DMS_DATASOURCE; every folder with a ".project" file holding id= is a project; every other file in a project
 * is a document, its properties in <folder>/.docs/<file name>.props). GUIDs as in dmscli.c: a document's Data1 = its
 * id (kept when it moves), Data4 = "DMSDOC"; a project's Data1 = its id, Data4 = "DMSPROJ". Versions as in
 * deliverables.c: a version is a document of its own whose props hold original=<id> and versionno=. The data
 * buffers' functions (aaApi_DmsDataBuffer*) serve the buffers made here and hand those made in deliverables.c and
 * sql.c to their functions. Strings are UTF-16. Failures record their error through aaApi_SetLastError and, where the thread turned
 * the error log on, add a line to the file $DMS_ERROR_LOG names. Only the functions that built code calls.
 */
#include <ctype.h>
#include <dirent.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <time.h>
#include <unistd.h>

#include "datasource.h"

typedef int BOOL;
typedef uint16_t WCHAR;
#define MAXP 4096

int aaApi_SetLastError(int errorId, const WCHAR *message, const WCHAR *detail);
int aaApi_NewDocumentVersionFromFile(int projectId, int documentId, const WCHAR *version, const WCHAR *localFile);
int deliverables_DmsDataBufferGetCount(void *buffer);
int deliverables_DmsDataBufferGetNumericProperty(void *buffer, int propertyId, int index);
const WCHAR *deliverables_DmsDataBufferGetStringProperty(void *buffer, int propertyId, int index);
const GUID *deliverables_DmsDataBufferGetGuidProperty(void *buffer, int propertyId, int index);
void deliverables_DmsDataBufferFree(void *buffer);
int sql_is_buffer(void *buffer);
int sql_buffer_count(void *buffer);
void sql_buffer_free(void *buffer);

/* error ids (ProjectWise.ErrorCode) */
enum { E_NOT_FOUND = 50000, E_NO_ACTIVE_DATASOURCE = 50045, E_INVALID_ARG = 58002, E_DUPLICATE_NAME = 58093,
       E_ALREADY_IN_USE = 58135, E_FILE = 59206 };

/* ---------- strings ---------- */

static void to_utf8(const WCHAR *in, char *out, int size) { utf16_to_utf8(in, out, size); }

/* a new UTF-16 copy of a UTF-8 string (malloc) */
static WCHAR *to_utf16(const char *in)
{
    int size = 2 * (int)strlen(in) + 1;
    WCHAR *out = malloc(sizeof(WCHAR) * size);
    utf8_to_utf16(in, out, size);
    return out;
}

/* string properties handed out stay valid for the next few calls (the callers copy them at once) */
static const WCHAR *text_result(const char *s)
{
    static WCHAR *ring[16];
    static int next = 0;
    free(ring[next]);
    ring[next] = to_utf16(s);
    const WCHAR *r = ring[next];
    next = (next + 1) % 16;
    return r;
}

/* the client's error log: the file $DMS_ERROR_LOG names, written where the thread turned writing on */
static __thread int g_write_error_log = 0;

const WCHAR *aaApi_GetErrorLogFile(void)
{
    const char *file = getenv("DMS_ERROR_LOG");
    return file && *file ? text_result(file) : NULL;
}

int aaApi_GetWriteErrorLogMode(void) { return g_write_error_log; }

BOOL aaApi_SetWriteErrorLogMode(int mode)
{
    g_write_error_log = mode != 0;
    return 1;
}

static BOOL fail(int id, const char *message)
{
    WCHAR *m = to_utf16(message);
    const char *file = getenv("DMS_ERROR_LOG");
    aaApi_SetLastError(id, m, NULL);
    free(m);
    if (g_write_error_log && file && *file) {
        FILE *log = fopen(file, "a");
        if (log) { fprintf(log, "%d %s\n", id, message); fclose(log); }
    }
    return 0;
}

/* SQL-like match: % any run of characters, _ one character, case-insensitive; NULL or empty pattern matches all */
static int like(const char *text, const char *pattern)
{
    if (!pattern || !*pattern) return 1;
    if (*pattern == '%') {
        for (const char *t = text;; ++t) { if (like(t, pattern + 1)) return 1; if (!*t) return 0; }
    }
    if (!*text) return 0;
    if (*pattern != '_' && tolower((unsigned char)*pattern) != tolower((unsigned char)*text)) return 0;
    return like(text + 1, pattern + 1);
}

static int by_name(const void *a, const void *b) { return strcmp((const char *)a, (const char *)b); }

/* ---------- the data source ---------- */

static const char *root(void)
{
    const char *r = getenv("DMS_DATASOURCE");
    struct stat st;
    return (r && *r && !stat(r, &st) && S_ISDIR(st.st_mode)) ? r : NULL;
}

static const char *user(void)
{
    const char *u = getenv("DMS_USER");
    return (u && *u) ? u : "user";
}

/* writes the property file, making its folder (.docs) where it is missing */
static BOOL props_save(const char *path, const props_t *p)
{
    char dir[MAXP];
    snprintf(dir, sizeof dir, "%s", path);
    *strrchr(dir, '/') = 0;
    mkdir(dir, 0777);
    return props_write(path, p);
}

/* a project or a document of the data source */
typedef struct {
    int is_project, id, project_id, parent_id;
    char folder[MAXP];   /* the project (folder), or the document's folder */
    char file[512];      /* the document's file name */
    char props_path[MAXP];
    props_t props;
    GUID guid, project_guid, parent_guid;
} item_t;

typedef struct { int n, cap, max_id; item_t *items; } list_t;

static GUID project_guid(int id)
{
    GUID g;
    memset(&g, 0, sizeof g);
    if (id <= 0) return g;
    g.d1 = (uint32_t)id;
    memcpy(g.d4, "DMSPROJ", 7);
    return g;
}

/* made from the document's id alone: a document keeps its GUID when it moves to another project */
static GUID document_guid(int id)
{
    GUID g;
    memset(&g, 0, sizeof g);
    g.d1 = (uint32_t)id;
    memcpy(g.d4, "DMSDOC", 6);
    return g;
}

static void add(list_t *l, const item_t *it)
{
    if (l->n == l->cap) { l->cap = l->cap ? 2 * l->cap : 64; l->items = realloc(l->items, sizeof(item_t) * l->cap); }
    l->items[l->n++] = *it;
    if (it->id > l->max_id) l->max_id = it->id;
}

static void walk(list_t *l, const char *folder, int project_id)
{
    DIR *d = opendir(folder);
    struct dirent *e;
    if (!d) return;
    while ((e = readdir(d))) {
        char path[MAXP];
        struct stat st;
        if (e->d_name[0] == '.') continue;
        snprintf(path, sizeof path, "%s/%s", folder, e->d_name);
        if (stat(path, &st)) continue;
        item_t it;
        memset(&it, 0, sizeof it);
        if (S_ISDIR(st.st_mode)) {
            it.is_project = 1;
            snprintf(it.folder, sizeof it.folder, "%s", path);
            snprintf(it.props_path, sizeof it.props_path, "%s/.project", path);
            props_read(it.props_path, &it.props);
            it.id = it.project_id = atoi(props_get(&it.props, "id"));
            it.parent_id = project_id;
            it.guid = it.project_guid = project_guid(it.id);
            it.parent_guid = project_guid(project_id);
            if (it.id > 0) add(l, &it);
            walk(l, path, it.id > 0 ? it.id : project_id);
        } else if (project_id > 0) {
            snprintf(it.folder, sizeof it.folder, "%s", folder);
            snprintf(it.file, sizeof it.file, "%s", e->d_name);
            snprintf(it.props_path, sizeof it.props_path, "%s/.docs/%s.props", folder, e->d_name);
            props_read(it.props_path, &it.props);
            it.id = atoi(props_get(&it.props, "id"));
            it.project_id = project_id;
            add(l, &it);
        }
    }
    closedir(d);
}

/* all projects and documents; a document without an id gets the highest id in use plus one */
static list_t load(void)
{
    list_t l = { 0, 0, 0, NULL };
    if (!root()) return l;
    walk(&l, root(), 0);
    for (int i = 0; i < l.n; ++i) {
        item_t *it = &l.items[i];
        if (!it->is_project) {
            if (it->id <= 0) {
                char num[32];
                it->id = ++l.max_id;
                snprintf(num, sizeof num, "%d", it->id);
                props_set(&it->props, "id", num);
                if (!*props_get(&it->props, "state")) props_set(&it->props, "state", "in");
                props_save(it->props_path, &it->props);
            }
            it->guid = document_guid(it->id);
            it->project_guid = project_guid(it->project_id);
        }
    }
    return l;
}

static item_t *by_guid(list_t *l, int is_project, const GUID *g)
{
    if (!g) return NULL;
    for (int i = 0; i < l->n; ++i)
        if (l->items[i].is_project == is_project && !memcmp(&l->items[i].guid, g, sizeof(GUID))) return &l->items[i];
    return NULL;
}

static item_t *project_by_id(list_t *l, int id)
{
    for (int i = 0; i < l->n; ++i)
        if (l->items[i].is_project && l->items[i].id == id) return &l->items[i];
    return NULL;
}

static int is_guid_empty(const GUID *g)
{
    static const GUID empty;
    return !g || !memcmp(g, &empty, sizeof empty);
}

static void doc_path(const item_t *it, char *out, int size) { snprintf(out, size, "%s/%s", it->folder, it->file); }

static int out_to_other(const item_t *it)
{
    return !strcmp(props_get(&it->props, "state"), "out") && strcmp(props_get(&it->props, "outuser"), user());
}

/* ---------- sign-in ---------- */

static char g_datasource_name[512];
static int g_handle = 1;

int aaApi_Initialize(uint32_t loadLastDatasource) { (void)loadLastDatasource; return 1; }
void aaApi_Uninitialize(void) { }

/* the data source is the root folder, named by its path or its folder name; the user becomes the one signed in */
BOOL aaApi_Login(int datasourceId, const WCHAR *userName, const WCHAR *password, const WCHAR *datasourceName, const WCHAR *workDir)
{
    char name[MAXP], u[512];
    (void)datasourceId; (void)password; (void)workDir;
    if (!root()) return fail(E_NO_ACTIVE_DATASOURCE, "No data source: DMS_DATASOURCE names no folder.");
    to_utf8(datasourceName, name, sizeof name);
    const char *base = strrchr(root(), '/') ? strrchr(root(), '/') + 1 : root();
    char *colon = strchr(name, ':');
    if (colon) *colon = 0;   /* "<datasource>:<schema>" */
    if (*name && strcmp(name, root()) && strcmp(name, base)) return fail(E_NOT_FOUND, "No such data source.");
    to_utf8(userName, u, sizeof u);
    if (*u) setenv("DMS_USER", u, 1);
    snprintf(g_datasource_name, sizeof g_datasource_name, "%s", base);
    return 1;
}

BOOL aaApi_AdminLogin(int datasourceId, const WCHAR *userName, const WCHAR *password, const WCHAR *workDir)
{
    return aaApi_Login(datasourceId, userName, password, NULL, workDir);
}

BOOL aaApi_LogoutByHandle(void *handle) { (void)handle; g_datasource_name[0] = 0; return 1; }
void *aaApi_ActivateDatasourceByHandle(void *handle) { return handle; }

/* ---------- data buffers ---------- */

enum { BUF_DATASOURCE = 8, BUF_PROJECT = 18, BUF_DOCUMENT = 7, BUF_COLUMN = 5, BUF_LINKDATA = 34, BUF_USER = 27,
       BUF_REFERENCE = 1000 /* made by aaApi_SelectReferenceInformation2 only */ };

#define BUFFER_MAGIC 0x42534D44u   /* "DMSB": a buffer made here */

/* a reference buffer's rows are the referenced documents, with their element ids and the master's GUID */
typedef struct { uint32_t magic; int type; list_t rows; GUID original; int ncols; char (*cols)[128]; int table; uint64_t *elements; GUID master; } buffer_t;

static buffer_t *new_buffer(int type)
{
    buffer_t *b = calloc(1, sizeof(buffer_t));
    b->magic = BUFFER_MAGIC;
    b->type = type;
    return b;
}

static int mine(void *buffer) { return buffer && ((buffer_t *)buffer)->magic == BUFFER_MAGIC; }

static const WCHAR *user_string(buffer_t *b, int propertyId, int index);
static int user_number_property(buffer_t *b, int propertyId, int index);
static void select_users(buffer_t *b, int userId);

/* the data source buffer (one row: the root), or an empty buffer of a kind the data source does not hold */
void *aaApi_DmsDataBufferSelect(int type)
{
    buffer_t *b = new_buffer(type);
    if (type == BUF_DATASOURCE && root()) {
        item_t it;
        memset(&it, 0, sizeof it);
        snprintf(it.folder, sizeof it.folder, "%s", root());
        add(&b->rows, &it);
    } else if (type == BUF_PROJECT) {
        list_t l = load();
        for (int i = 0; i < l.n; ++i)
            if (l.items[i].is_project) add(&b->rows, &l.items[i]);
        free(l.items);
    } else if (type == BUF_USER) {
        select_users(b, 0);
    }
    return b;
}

/* the users of a user buffer: by id (0: all) */
void *aaApi_SelectUserDataBufferById(int userId)
{
    buffer_t *b = new_buffer(BUF_USER);
    select_users(b, userId);
    if (!b->ncols) fail(E_NOT_FOUND, "No such user.");
    return b;
}

int aaApi_DmsDataBufferGetCount(void *buffer)
{
    int type;
    if (sql_is_buffer(buffer)) return sql_buffer_count(buffer);
    if (!mine(buffer)) return deliverables_DmsDataBufferGetCount(buffer);
    type = ((buffer_t *)buffer)->type;
    return type == BUF_COLUMN || type == BUF_USER ? ((buffer_t *)buffer)->ncols : ((buffer_t *)buffer)->rows.n;
}

void aaApi_DmsDataBufferFree(void *buffer)
{
    if (sql_is_buffer(buffer)) { sql_buffer_free(buffer); return; }
    if (!mine(buffer)) { deliverables_DmsDataBufferFree(buffer); return; }
    free(((buffer_t *)buffer)->cols);
    free(((buffer_t *)buffer)->elements);
    free(((buffer_t *)buffer)->rows.items);
    free(buffer);
}

static item_t *row(void *buffer, int index)
{
    buffer_t *b = buffer;
    if (!b || index < 0 || index >= b->rows.n) { fail(E_INVALID_ARG, "No such row."); return NULL; }
    return &b->rows.items[index];
}

/* a column of the attribute table (ProjectWise.LinkTableCol.Buffer: 1 id, 2 table, 3 SQL type, 6 type, 7 length,
   9 name, 10 description, 11 format) */
static const WCHAR *column_string(buffer_t *b, int propertyId, int index)
{
    if (index < 0 || index >= b->ncols) { fail(E_INVALID_ARG, "No such column."); return NULL; }
    return text_result(propertyId == 9 ? b->cols[index] : "");
}

static int column_number(buffer_t *b, int propertyId, int index)
{
    if (index < 0 || index >= b->ncols) { fail(E_INVALID_ARG, "No such column."); return 0; }
    switch (propertyId) {
    case 1: return index + 1;
    case 2: return b->table;
    case 3: return 13;      /* NativeSQLDataType.VarWChar */
    case 6: return 12;      /* LinkTableCol.Type.Wchar */
    case 7: return 1024;
    }
    return 0;
}

static const char *mime(const char *file)
{
    static const char *types[][2] = { { ".dwg", "image/vnd.dwg" }, { ".dgn", "image/vnd.dgn" }, { ".pdf", "application/pdf" },
                                      { ".txt", "text/plain" }, { ".xml", "text/xml" }, { ".png", "image/png" },
                                      { ".jpg", "image/jpeg" }, { ".rvt", "application/octet-stream" } };
    const char *ext = strrchr(file, '.');
    for (size_t i = 0; ext && i < sizeof types / sizeof types[0]; ++i)
        if (!strcasecmp(ext, types[i][0])) return types[i][1];
    return "application/octet-stream";
}

static void file_time(const item_t *it, char *out, int size)
{
    char path[MAXP];
    struct stat st;
    doc_path(it, path, sizeof path);
    out[0] = 0;
    if (!stat(path, &st)) strftime(out, size, "%Y-%m-%d %H:%M:%S", localtime(&st.st_mtime));
}

/* project properties (ProjectWise.Project.Buffer.Property) and document properties (Document.Buffer.Property) */
const WCHAR *aaApi_DmsDataBufferGetStringProperty(void *buffer, int propertyId, int index)
{
    if (!mine(buffer)) return deliverables_DmsDataBufferGetStringProperty(buffer, propertyId, index);
    if (((buffer_t *)buffer)->type == BUF_COLUMN) return column_string(buffer, propertyId, index);
    if (((buffer_t *)buffer)->type == BUF_USER) return user_string(buffer, propertyId, index);
    item_t *it = row(buffer, index);
    char value[MAXP] = "";
    if (!it) return NULL;
    switch (((buffer_t *)buffer)->type) {
    case BUF_DATASOURCE:
        if (propertyId == 3 || propertyId == 4 || propertyId == 7) snprintf(value, sizeof value, "%s", strrchr(it->folder, '/') ? strrchr(it->folder, '/') + 1 : it->folder);
        break;
    case BUF_PROJECT:
        switch (propertyId) {
        case 12: snprintf(value, sizeof value, "%s", *props_get(&it->props, "name") ? props_get(&it->props, "name") : strrchr(it->folder, '/') + 1); break;
        case 13: snprintf(value, sizeof value, "%s", props_get(&it->props, "description")); break;
        case 14: snprintf(value, sizeof value, "%s", props_get(&it->props, "code")); break;
        case 15: snprintf(value, sizeof value, "%s", props_get(&it->props, "version")); break;
        }
        break;
    case BUF_DOCUMENT:
        switch (propertyId) {
        case 20: snprintf(value, sizeof value, "%s", *props_get(&it->props, "name") ? props_get(&it->props, "name") : it->file); break;
        case 21: snprintf(value, sizeof value, "%s", it->file); break;
        case 22: snprintf(value, sizeof value, "%s", props_get(&it->props, "description")); break;
        case 23: snprintf(value, sizeof value, "%s", props_get(&it->props, "version")); break;
        case 24: case 25: case 40: file_time(it, value, sizeof value); break;
        case 26: snprintf(value, sizeof value, "%s", !strcmp(props_get(&it->props, "state"), "out") ? "CO" : "CI"); break;
        case 56: snprintf(value, sizeof value, "%s", mime(it->file)); break;
        }
        break;
    }
    return text_result(value);
}

/* a user's id: a stable number made from the user name, as dmscli.c makes it (never 0) */
static int user_number(const char *name)
{
    uint32_t h = 5381;
    if (!name || !*name) return 0;
    while (*name) h = h * 33 + (unsigned char)*name++;
    return (int)(h % 2000000000u) + 1;
}

/* the data source's users: the one signed in and each who has a document out, in order of name (ProjectWise.User.Buffer:
   1 id, 2 name; no description, password, e-mail or security provider; type "" (enabled)) */
static void select_users(buffer_t *b, int userId)
{
    list_t l = load();
    const char *names[1024];
    int n = 0;
    names[n++] = user();
    for (int i = 0; i < l.n && n < 1024; ++i)
        if (!l.items[i].is_project && !strcmp(props_get(&l.items[i].props, "state"), "out") && *props_get(&l.items[i].props, "outuser"))
            names[n++] = props_get(&l.items[i].props, "outuser");
    for (int i = 0; i < n; ++i) {
        int known = 0;
        for (int c = 0; c < b->ncols && !known; ++c) known = !strcmp(b->cols[c], names[i]);
        if (known || (userId && user_number(names[i]) != userId)) continue;
        b->cols = realloc(b->cols, sizeof *b->cols * (b->ncols + 1));
        snprintf(b->cols[b->ncols++], sizeof *b->cols, "%s", names[i]);
    }
    qsort(b->cols, b->ncols, sizeof *b->cols, by_name);
    free(l.items);
}

static const WCHAR *user_string(buffer_t *b, int propertyId, int index)
{
    if (index < 0 || index >= b->ncols) { fail(E_INVALID_ARG, "No such user."); return NULL; }
    return text_result(propertyId == 2 ? b->cols[index] : "");
}

static int user_number_property(buffer_t *b, int propertyId, int index)
{
    if (index < 0 || index >= b->ncols) { fail(E_INVALID_ARG, "No such user."); return 0; }
    return propertyId == 1 ? user_number(b->cols[index]) : 0;
}

int aaApi_DmsDataBufferGetNumericProperty(void *buffer, int propertyId, int index)
{
    if (!mine(buffer)) return deliverables_DmsDataBufferGetNumericProperty(buffer, propertyId, index);
    if (((buffer_t *)buffer)->type == BUF_COLUMN) return column_number(buffer, propertyId, index);
    if (((buffer_t *)buffer)->type == BUF_USER) return user_number_property(buffer, propertyId, index);
    item_t *it = row(buffer, index);
    char path[MAXP];
    struct stat st;
    if (!it) return 0;
    switch (((buffer_t *)buffer)->type) {
    case BUF_PROJECT:
        switch (propertyId) {
        case 1: return it->id;
        case 3: return atoi(props_get(&it->props, "manager"));
        case 4: return atoi(props_get(&it->props, "storage"));
        case 7: return atoi(props_get(&it->props, "workflow"));
        case 9: return atoi(props_get(&it->props, "type"));
        case 21: return atoi(props_get(&it->props, "env"));
        case 22: return it->parent_id;
        case 23: return atoi(props_get(&it->props, "mgrtype"));
        case 30: return atoi(props_get(&it->props, "flags"));
        }
        return 0;
    case BUF_DOCUMENT:
        switch (propertyId) {
        case 1: return it->id;
        case 2: return atoi(props_get(&it->props, "versionno"));
        case 6: return !strcmp(props_get(&it->props, "state"), "out") ? user_number(props_get(&it->props, "outuser")) : 0;
        case 7: doc_path(it, path, sizeof path); return stat(path, &st) ? 0 : (int)st.st_size;
        case 8: return atoi(props_get(&it->props, "filetype"));
        case 9: return atoi(props_get(&it->props, "itemtype"));
        case 10: return atoi(props_get(&it->props, "storage"));
        case 15: return atoi(props_get(&it->props, "application"));
        case 18: return atoi(props_get(&it->props, "original"));
        case 19: return !strcmp(props_get(&it->props, "state"), "out") && !out_to_other(it);
        case 29: return it->project_id;
        case 35: return atoi(props_get(&it->props, "final"));
        }
        return 0;
    }
    return 0;
}

uint64_t aaApi_DmsDataBufferGetUint64Property(void *buffer, int propertyId, int index)
{
    if (mine(buffer) && ((buffer_t *)buffer)->type == BUF_REFERENCE && propertyId == 1)
        return row(buffer, index) ? ((buffer_t *)buffer)->elements[index] : 0;
    return (uint64_t)(uint32_t)aaApi_DmsDataBufferGetNumericProperty(buffer, propertyId, index);
}

const GUID *aaApi_DmsDataBufferGetGuidProperty(void *buffer, int propertyId, int index)
{
    if (!mine(buffer)) return deliverables_DmsDataBufferGetGuidProperty(buffer, propertyId, index);
    item_t *it = row(buffer, index);
    if (!it) return NULL;
    switch (((buffer_t *)buffer)->type) {
    case BUF_PROJECT: return propertyId == 25 ? &it->guid : propertyId == 26 ? &it->parent_guid : NULL;
    case BUF_REFERENCE: return propertyId == 2 ? &((buffer_t *)buffer)->master : propertyId == 4 ? &it->guid : NULL;
    case BUF_DOCUMENT:
        if (propertyId == 47) return &it->guid;
        if (propertyId == 48) return &it->project_guid;
        if (propertyId == 49) {   /* the original's GUID (empty for an original) */
            int original = atoi(props_get(&it->props, "original"));
            ((buffer_t *)buffer)->original = original > 0 ? document_guid(original) : project_guid(0);
            return &((buffer_t *)buffer)->original;
        }
        return NULL;
    }
    return NULL;
}

/* ---------- projects ---------- */

/* project fields (as ProjectWise.NativeMethods.AADMSPROJGUIDTITEM); the mask says which are set */
typedef struct {
    uint32_t flags;
    GUID guid, parent;
    int32_t storage, manager, type, workflow, env, mgrtype;
    const WCHAR *name, *desc;
} project_fields_t;

enum { PF_NAME = 0x1, PF_DESC = 0x2, PF_STORAGE = 0x4, PF_MANAGER = 0x8, PF_TYPE = 0x10, PF_WORKFLOW = 0x20, PF_ENV = 0x40,
       PF_MGRTYPE = 0x80, PF_GUID = 0x100, PF_PARENT = 0x200, PF_RECURSIVE = 0x1000 };

/* the children of a parent project (0: the top level) */
void *aaApi_SelectProjectDataBuffer(int parentId)
{
    buffer_t *b = new_buffer(BUF_PROJECT);
    list_t l = load();
    for (int i = 0; i < l.n; ++i)
        if (l.items[i].is_project && l.items[i].parent_id == parentId) add(&b->rows, &l.items[i]);
    free(l.items);
    return b;
}

void *aaApi_GUIDSelectProjectDataBuffer(const GUID *projectGuid)
{
    buffer_t *b = new_buffer(BUF_PROJECT);
    list_t l = load();
    item_t *it = by_guid(&l, 1, projectGuid);
    if (it) add(&b->rows, it);
    else fail(E_NOT_FOUND, "No such project.");
    free(l.items);
    return b;
}

static int below(list_t *l, const item_t *it, int ancestor)
{
    for (int p = it->parent_id; p > 0;) {
        if (p == ancestor) return 1;
        item_t *parent = project_by_id(l, p);
        p = parent ? parent->parent_id : 0;
    }
    return ancestor == 0;
}

/* the children (recursive: all below) of a parent project (empty GUID: the top level), by name pattern where given */
void *aaApi_GUIDSelectProjectDataBufferByStruct(const GUID *parentGuid, const project_fields_t *criteria)
{
    buffer_t *b = new_buffer(BUF_PROJECT);
    list_t l = load();
    char pattern[512] = "";
    int parent = 0;
    if (!is_guid_empty(parentGuid)) {
        item_t *p = by_guid(&l, 1, parentGuid);
        if (!p) { free(l.items); fail(E_NOT_FOUND, "No such project."); return b; }
        parent = p->id;
    }
    if (criteria && (criteria->flags & PF_NAME)) to_utf8(criteria->name, pattern, sizeof pattern);
    for (int i = 0; i < l.n; ++i) {
        item_t *it = &l.items[i];
        const char *name = *props_get(&it->props, "name") ? props_get(&it->props, "name") : strrchr(it->folder, '/') + 1;
        if (!it->is_project || !like(name, pattern)) continue;
        if (criteria && (criteria->flags & PF_RECURSIVE) ? below(&l, it, parent) : it->parent_id == parent) add(&b->rows, it);
    }
    free(l.items);
    return b;
}

static void set_number(props_t *p, const char *key, int value)
{
    char num[32];
    snprintf(num, sizeof num, "%d", value);
    props_set(p, key, num);
}

static void apply_project_fields(props_t *p, const project_fields_t *f)
{
    char text[1024];
    if (f->flags & PF_DESC) { to_utf8(f->desc, text, sizeof text); props_set(p, "description", text); }
    if (f->flags & PF_STORAGE) set_number(p, "storage", f->storage);
    if (f->flags & PF_MANAGER) set_number(p, "manager", f->manager);
    if (f->flags & PF_TYPE) set_number(p, "type", f->type);
    if (f->flags & PF_WORKFLOW) set_number(p, "workflow", f->workflow);
    if (f->flags & PF_ENV) set_number(p, "env", f->env);
    if (f->flags & PF_MGRTYPE) set_number(p, "mgrtype", f->mgrtype);
}

/* a folder named after the project below its parent (the root where none is given) */
BOOL aaApi_GUIDCreateProject2(const project_fields_t *fields, GUID *newGuid, GUID *newPropertyGuid)
{
    char name[512], folder[MAXP], props_path[MAXP];
    list_t l;
    props_t p = { 0 };
    if (!root()) return fail(E_NO_ACTIVE_DATASOURCE, "No data source.");
    if (!fields || !(fields->flags & PF_NAME)) return fail(E_INVALID_ARG, "A project needs a name.");
    to_utf8(fields->name, name, sizeof name);
    if (!*name || strchr(name, '/') || name[0] == '.') return fail(E_INVALID_ARG, "Not a valid project name.");
    l = load();
    const char *parent_folder = root();
    if ((fields->flags & PF_PARENT) && !is_guid_empty(&fields->parent)) {
        item_t *parent = by_guid(&l, 1, &fields->parent);
        if (!parent) { free(l.items); return fail(E_NOT_FOUND, "No such parent project."); }
        parent_folder = parent->folder;
    }
    snprintf(folder, sizeof folder, "%s/%s", parent_folder, name);
    int id = l.max_id + 1;
    free(l.items);
    if (mkdir(folder, 0777)) return fail(E_DUPLICATE_NAME, "A project of that name exists.");
    set_number(&p, "id", id);
    props_set(&p, "name", name);
    apply_project_fields(&p, fields);
    snprintf(props_path, sizeof props_path, "%s/.project", folder);
    if (!props_save(props_path, &p)) return fail(E_FILE, "The project could not be written.");
    if (newGuid) *newGuid = project_guid(id);
    if (newPropertyGuid) memset(newPropertyGuid, 0, sizeof(GUID));
    return 1;
}

/* a new name renames the folder */
BOOL aaApi_GUIDModifyProject2(const project_fields_t *fields)
{
    list_t l = load();
    item_t *it = fields ? by_guid(&l, 1, &fields->guid) : NULL;
    if (!it) { free(l.items); return fail(E_NOT_FOUND, "No such project."); }
    item_t project = *it;
    free(l.items);
    apply_project_fields(&project.props, fields);
    if (fields->flags & PF_NAME) {
        char name[512], folder[MAXP];
        to_utf8(fields->name, name, sizeof name);
        if (!*name || strchr(name, '/') || name[0] == '.') return fail(E_INVALID_ARG, "Not a valid project name.");
        snprintf(folder, sizeof folder, "%.*s/%s", (int)(strrchr(project.folder, '/') - project.folder), project.folder, name);
        if (strcmp(folder, project.folder)) {
            if (!access(folder, F_OK) || rename(project.folder, folder)) return fail(E_DUPLICATE_NAME, "A project of that name exists.");
            snprintf(project.props_path, sizeof project.props_path, "%s/.project", folder);
        }
        props_set(&project.props, "name", name);
    }
    return props_save(project.props_path, &project.props) ? 1 : fail(E_FILE, "The project could not be written.");
}

BOOL aaApi_GetProjectGUIDsByIds(int count, const int *ids, GUID *guids)
{
    list_t l = load();
    BOOL all = 1;
    for (int i = 0; i < count; ++i) {
        item_t *it = project_by_id(&l, ids[i]);
        if (it) guids[i] = it->guid;
        else { memset(&guids[i], 0, sizeof(GUID)); all = 0; }
    }
    free(l.items);
    return all ? 1 : fail(E_NOT_FOUND, "No such project.");
}

BOOL aaApi_GetProjectIdsByGUIDs(int count, const GUID *guids, int *ids)
{
    list_t l = load();
    BOOL all = 1;
    for (int i = 0; i < count; ++i) {
        item_t *it = by_guid(&l, 1, &guids[i]);
        ids[i] = it ? it->id : 0;
        if (!it) all = 0;
    }
    free(l.items);
    return all ? 1 : fail(E_NOT_FOUND, "No such project.");
}

/* ---------- documents ---------- */

void *aaApi_GUIDSelectDocumentDataBuffer(const GUID *documentGuid)
{
    buffer_t *b = new_buffer(BUF_DOCUMENT);
    list_t l = load();
    item_t *it = by_guid(&l, 0, documentGuid);
    if (it) add(&b->rows, it);
    else fail(E_NOT_FOUND, "No such document.");
    free(l.items);
    return b;
}

/* the documents of a project, filtered by file name, name, description and version patterns (NULL: any) */
void *aaApi_GUIDSelectDocumentDataBufferByNameProp(const GUID *projectGuid, const WCHAR *fileName, const WCHAR *name,
                                                   const WCHAR *desc, const WCHAR *version)
{
    buffer_t *b = new_buffer(BUF_DOCUMENT);
    list_t l = load();
    char f[512], n[512], d[1024], v[128];
    item_t *project = by_guid(&l, 1, projectGuid);
    to_utf8(fileName, f, sizeof f);
    to_utf8(name, n, sizeof n);
    to_utf8(desc, d, sizeof d);
    to_utf8(version, v, sizeof v);
    if (!project) fail(E_NOT_FOUND, "No such project.");
    for (int i = 0; project && i < l.n; ++i) {
        item_t *it = &l.items[i];
        /* a version (deliverables.c) is listed through its document's version chain, not as a document */
        if (it->is_project || it->project_id != project->id || atoi(props_get(&it->props, "original")) > 0) continue;
        const char *doc_name = *props_get(&it->props, "name") ? props_get(&it->props, "name") : it->file;
        if (like(it->file, f) && like(doc_name, n) && like(props_get(&it->props, "description"), d) && like(props_get(&it->props, "version"), v))
            add(&b->rows, it);
    }
    free(l.items);
    return b;
}

/* the references of a master document, of one element (0: all) and to one document (NULL: any); the data source
   keeps no models, nest depths or reference types (0) */
void *aaApi_SelectReferenceInformation2(uint64_t element, const GUID *masterGuid, int masterModelId, const GUID *referenceGuid,
                                        int referenceModelId, int nestDepth, int referenceType, int flags)
{
    buffer_t *b = new_buffer(BUF_REFERENCE);
    list_t l = load();
    item_t *master = by_guid(&l, 0, masterGuid), *ref;
    (void)masterModelId; (void)referenceModelId; (void)nestDepth; (void)referenceType; (void)flags;
    if (!master) fail(E_NOT_FOUND, "No such document.");
    else b->master = master->guid;
    for (int i = 0; master && i < master->props.n; ++i) {
        uint64_t id = strtoull(master->props.key[i] + 4, NULL, 10);
        GUID g = document_guid(atoi(master->props.val[i]));
        if (strncmp(master->props.key[i], "ref.", 4) || (element && id != element) || !(ref = by_guid(&l, 0, &g))) continue;
        if (referenceGuid && !is_guid_empty(referenceGuid) && memcmp(&ref->guid, referenceGuid, sizeof(GUID))) continue;
        b->elements = realloc(b->elements, sizeof(uint64_t) * (b->rows.n + 1));
        b->elements[b->rows.n] = id;
        add(&b->rows, ref);
    }
    free(l.items);
    return b;
}

/* operation (ProjectWise.Documents.FetchFlags): low bits 0 check out, 1 export, 2 copy out */
enum { FETCH_EXPORT = 1, FETCH_COPYOUT = 2 };

/* copies the document to the destination folder (default: the working directory below the document's folder path
   relative to the root); a check-out marks it out to the user. *resultFilename: the local file (free with aaApi_Free) */
static BOOL fetch(item_t it, int operation, const WCHAR *destFolder, const WCHAR *localFilename, WCHAR **resultFilename, char *path)
{
    char dest[MAXP], local[512], src[MAXP];
    int checkout = (operation & 3) == 0;
    if (checkout && out_to_other(&it)) return fail(E_ALREADY_IN_USE, "The document is checked out to another user.");
    to_utf8(destFolder, dest, sizeof dest);
    to_utf8(localFilename, local, sizeof local);
    if (!*dest) {
        const char *w = getenv("DMS_WORKDIR");
        if (w && *w) snprintf(dest, sizeof dest, "%s", w);
        else snprintf(dest, sizeof dest, "%s/dms_work", getenv("HOME") ? getenv("HOME") : "/tmp");
        strncat(dest, it.folder + strlen(root()), sizeof dest - strlen(dest) - 1);
    }
    snprintf(path, MAXP, "%s/%s", dest, *local ? local : it.file);
    doc_path(&it, src, sizeof src);
    if (!copy_file(src, path)) return fail(E_FILE, "The document's file could not be copied.");
    if (checkout) {
        props_set(&it.props, "state", "out");
        props_set(&it.props, "outuser", user());
        props_set(&it.props, "outpath", path);
    } else if ((operation & 3) == FETCH_COPYOUT && strcmp(props_get(&it.props, "state"), "out")) {
        props_set(&it.props, "outpath", path);
    }
    if (!props_save(it.props_path, &it.props)) return fail(E_FILE, "The document could not be written.");
    if (resultFilename) *resultFilename = to_utf16(path);
    return 1;
}

BOOL aaApi_GUIDFetchDocumentFromServerExt(uint32_t datasource, const GUID *documentGuid, int operation, const WCHAR *destFolder,
                                          const WCHAR *localFilename, int versionFlags, WCHAR **resultFilename)
{
    char path[MAXP];
    (void)datasource; (void)versionFlags;
    list_t l = load();
    item_t *found = by_guid(&l, 0, documentGuid);
    if (!found) { free(l.items); return fail(E_NOT_FOUND, "No such document."); }
    item_t it = *found;
    free(l.items);
    return fetch(it, operation, destFolder, localFilename, resultFilename, path);
}

/* a check-out location set: where fetched documents went (ProjectWise.CheckOutLocation.Buffer properties) */
#define CHECKLIST_MAGIC 0x4C4B4843u   /* "CHKL" */
typedef struct { uint32_t magic; item_t doc; int type; char local[MAXP]; } checklist_t;

/* the document of a full name ("<folder>/<file>", absolute or below the root, as the monikers give it) fetched as
   aaApi_GUIDFetchDocumentFromServerExt does; *checkList (when given) gets the set of its one location (free with
   aaApi_FreeChklSet) */
BOOL aaApi_FetchDocumentFromServerExt3(uint32_t datasource, int operation, int checklistId, int security, const WCHAR *fullFilename,
                                       const WCHAR *destFolder, const WCHAR *localFilename, int versionFlags, WCHAR **resultFilename,
                                       void **checkList)
{
    char name[MAXP], path[MAXP];
    item_t *found = NULL;
    (void)datasource; (void)checklistId; (void)security; (void)versionFlags;
    to_utf8(fullFilename, name, sizeof name);
    list_t l = load();
    for (int i = 0; i < l.n && !found && root(); ++i) {
        char full[MAXP];
        doc_path(&l.items[i], full, sizeof full);
        if (!l.items[i].is_project && (!strcmp(full, name) || (!strncmp(full, root(), strlen(root())) && !strcmp(full + strlen(root()) + 1, name))))
            found = &l.items[i];
    }
    if (!found) { free(l.items); return fail(E_NOT_FOUND, "No such document."); }
    item_t it = *found;
    free(l.items);
    if (!fetch(it, operation, destFolder, localFilename, resultFilename, path)) return 0;
    if (checkList) {
        static const int types[] = { 1, 2, 0, 0 };   /* CheckOutLocation.Type: checked out, exported, copied */
        checklist_t *c = calloc(1, sizeof *c);
        c->magic = CHECKLIST_MAGIC;
        c->doc = it;
        c->type = types[operation & 3];
        snprintf(c->local, sizeof c->local, "%s", path);
        *checkList = c;
    }
    return 1;
}

static checklist_t *checklist(void *set, int row)
{
    checklist_t *c = set;
    if (!c || c->magic != CHECKLIST_MAGIC || row != 0) { fail(E_INVALID_ARG, "No such check-out location."); return NULL; }
    return c;
}

int aaApi_GetChklSetItemCount(void *set) { return checklist(set, 0) ? 1 : -1; }
BOOL aaApi_FreeChklSet(void *set) { if (!checklist(set, 0)) return 0; free(set); return 1; }

int aaApi_GetChklSetNumericProperty(void *set, int propertyId, int row)
{
    checklist_t *c = checklist(set, row);
    if (!c) return 0;
    switch (propertyId) {
    case 1: return c->doc.project_id;
    case 2: return c->doc.id;
    case 4: return c->type;
    }
    return 0;
}

/* 10/13 the remote and local host (this machine), 11/12 the document's folder and file, 14/15 the local copy's, 16 the
   document's version, 17 its mime type */
const WCHAR *aaApi_GetChklSetStringProperty(void *set, int propertyId, int row)
{
    checklist_t *c = checklist(set, row);
    char value[MAXP] = "";
    if (!c) return NULL;
    switch (propertyId) {
    case 10: case 13: gethostname(value, sizeof value); break;
    case 11: snprintf(value, sizeof value, "%s", c->doc.folder); break;
    case 12: snprintf(value, sizeof value, "%s", c->doc.file); break;
    case 14: snprintf(value, sizeof value, "%.*s", (int)(strrchr(c->local, '/') - c->local), c->local); break;
    case 15: snprintf(value, sizeof value, "%s", strrchr(c->local, '/') + 1); break;
    case 16: snprintf(value, sizeof value, "%s", props_get(&c->doc.props, "version")); break;
    case 17: snprintf(value, sizeof value, "%s", mime(c->doc.file)); break;
    }
    return text_result(value);
}

const GUID *aaApi_GetChklSetGuidProperty(void *set, int propertyId, int row)
{
    checklist_t *c = checklist(set, row);
    return c && propertyId == 20 ? &c->doc.guid : NULL;
}

/* a new document in a project: a copy of the source file (an empty file where none is given) under the file name
   (default: the document name); *documentGuid gets its GUID */
BOOL aaApi_GUIDCreateDocument(GUID *documentGuid, const GUID *projectGuid, int storage, int fileType, int itemType, int application,
                              int locked, int propagateAccess, const WCHAR *sourcePath, const WCHAR *disclaimer, const WCHAR *name,
                              const WCHAR *description, const WCHAR *fileName, int noCheckout, uint32_t cloak,
                              const WCHAR *localFilePath, int checklist, int *dsoId)
{
    char src[MAXP], n[512], d[1024], f[512], path[MAXP];
    item_t it;
    (void)locked; (void)propagateAccess; (void)disclaimer; (void)noCheckout; (void)cloak; (void)localFilePath; (void)checklist;
    list_t l = load();
    item_t *project = by_guid(&l, 1, projectGuid);
    int id = l.max_id + 1;
    if (!project) { free(l.items); return fail(E_NOT_FOUND, "No such project."); }
    memset(&it, 0, sizeof it);
    snprintf(it.folder, sizeof it.folder, "%s", project->folder);
    free(l.items);
    to_utf8(sourcePath, src, sizeof src);
    to_utf8(name, n, sizeof n);
    to_utf8(description, d, sizeof d);
    to_utf8(fileName, f, sizeof f);
    if (!*f) snprintf(f, sizeof f, "%s", *n ? n : (strrchr(src, '/') ? strrchr(src, '/') + 1 : src));
    if (!*f || strchr(f, '/') || f[0] == '.') return fail(E_INVALID_ARG, "Not a valid file name.");
    snprintf(it.file, sizeof it.file, "%s", f);
    doc_path(&it, path, sizeof path);
    if (!access(path, F_OK)) return fail(E_DUPLICATE_NAME, "A document with that file name exists in the project.");
    if (*src) { if (!copy_file(src, path)) return fail(E_FILE, "The source file could not be copied."); }
    else { FILE *empty = fopen(path, "w"); if (!empty) return fail(E_FILE, "The file could not be made."); fclose(empty); }
    snprintf(it.props_path, sizeof it.props_path, "%s/.docs/%s.props", it.folder, it.file);
    set_number(&it.props, "id", id);
    props_set(&it.props, "state", "in");
    if (*n) props_set(&it.props, "name", n);
    if (*d) props_set(&it.props, "description", d);
    if (storage) set_number(&it.props, "storage", storage);
    if (fileType) set_number(&it.props, "filetype", fileType);
    if (itemType) set_number(&it.props, "itemtype", itemType);
    if (application) set_number(&it.props, "application", application);
    if (!props_save(it.props_path, &it.props)) return fail(E_FILE, "The document could not be written.");
    if (documentGuid) *documentGuid = document_guid(id);
    if (dsoId) *dsoId = 0;
    return 1;
}

/* the versions of a document (props "original=<id>", deliverables.c) go where it goes: into folder dir, or away with
   it (dir NULL) */
static void versions_of(int id, const char *dir)
{
    list_t l = load();
    for (int i = 0; i < l.n; ++i) {
        item_t *v = &l.items[i];
        char from[MAXP], to[MAXP];
        if (v->is_project || atoi(props_get(&v->props, "original")) != id) continue;
        doc_path(v, from, sizeof from);
        if (!dir) { remove(from); remove(v->props_path); continue; }
        snprintf(to, sizeof to, "%s/%s", dir, v->file);
        if (!strcmp(from, to) || !access(to, F_OK) || rename(from, to)) continue;
        remove(v->props_path);
        snprintf(to, sizeof to, "%s/.docs/%s.props", dir, v->file);
        props_save(to, &v->props);
    }
    free(l.items);
}

BOOL aaApi_GUIDDeleteDocument(uint32_t datasource, const GUID *documentGuid)
{
    char path[MAXP];
    (void)datasource;
    list_t l = load();
    item_t *it = by_guid(&l, 0, documentGuid);
    BOOL ok;
    if (!it) { free(l.items); return fail(E_NOT_FOUND, "No such document."); }
    if (out_to_other(it)) { free(l.items); return fail(E_ALREADY_IN_USE, "The document is checked out to another user."); }
    doc_path(it, path, sizeof path);
    ok = !remove(path);
    remove(it->props_path);
    if (ok) versions_of(it->id, NULL);
    free(l.items);
    return ok ? 1 : fail(E_FILE, "The document's file could not be removed.");
}

/* moves a document to another project (destFolder) and/or renames its file; a target document (in *document, when
   not empty) is deleted and the source takes its project. *document gets the moved document's GUID */
BOOL aaApi_GUIDMoveDocument2(const GUID *sourceGuid, const GUID *destFolder, GUID *document, const WCHAR *name,
                             const WCHAR *unused, const WCHAR *fileName, const WCHAR *workDir, uint32_t flags)
{
    char n[512], f[512], from[MAXP], to[MAXP], props_to[MAXP], dir[MAXP];
    (void)unused; (void)workDir; (void)flags;
    list_t l = load();
    item_t *found = by_guid(&l, 0, sourceGuid);
    if (!found) { free(l.items); return fail(E_NOT_FOUND, "No such document."); }
    item_t it = *found;
    snprintf(dir, sizeof dir, "%s", it.folder);
    if (destFolder) {
        item_t *p = by_guid(&l, 1, destFolder);
        if (!p) { free(l.items); return fail(E_NOT_FOUND, "No such project."); }
        snprintf(dir, sizeof dir, "%s", p->folder);
    }
    item_t *target = is_guid_empty(document) ? NULL : by_guid(&l, 0, document);
    if (target) {
        if (out_to_other(target)) { free(l.items); return fail(E_ALREADY_IN_USE, "The target is checked out to another user."); }
        char target_path[MAXP];
        doc_path(target, target_path, sizeof target_path);
        remove(target_path);
        remove(target->props_path);
        snprintf(dir, sizeof dir, "%s", target->folder);
    }
    free(l.items);
    if (out_to_other(&it)) return fail(E_ALREADY_IN_USE, "The document is checked out to another user.");
    to_utf8(name, n, sizeof n);
    to_utf8(fileName, f, sizeof f);
    if (*f && (strchr(f, '/') || f[0] == '.')) return fail(E_INVALID_ARG, "Not a valid file name.");
    doc_path(&it, from, sizeof from);
    snprintf(to, sizeof to, "%s/%s", dir, *f ? f : it.file);
    if (strcmp(from, to)) {
        if (!access(to, F_OK)) return fail(E_DUPLICATE_NAME, "A document with that file name exists in the project.");
        if (rename(from, to)) return fail(E_FILE, "The document's file could not be moved.");
        remove(it.props_path);
    }
    if (*n) props_set(&it.props, "name", n);
    snprintf(props_to, sizeof props_to, "%s/.docs/%s", dir, strrchr(to, '/') + 1);
    strncat(props_to, ".props", sizeof props_to - strlen(props_to) - 1);
    if (!props_save(props_to, &it.props)) return fail(E_FILE, "The document could not be written.");
    versions_of(it.id, dir);
    if (document) *document = document_guid(it.id);
    return 1;
}

BOOL aaApi_GUIDChangeDocumentFile(const GUID *documentGuid, const WCHAR *newFile)
{
    char src[MAXP], path[MAXP];
    list_t l = load();
    item_t *it = by_guid(&l, 0, documentGuid);
    if (!it) { free(l.items); return fail(E_NOT_FOUND, "No such document."); }
    int other = out_to_other(it);
    doc_path(it, path, sizeof path);
    free(l.items);
    if (other) return fail(E_ALREADY_IN_USE, "The document is checked out to another user.");
    to_utf8(newFile, src, sizeof src);
    return copy_file(src, path) ? 1 : fail(E_FILE, "The file could not be copied.");
}

/* a new version: a copy of the document's file as a document of its own (deliverables.c); *newGuid gets its GUID */
BOOL aaApi_GUIDNewDocumentVersion(uint32_t flags, const GUID *documentGuid, const WCHAR *checkinFile, const WCHAR *checkoutFile, GUID *newGuid)
{
    (void)flags; (void)checkoutFile;
    list_t l = load();
    item_t *it = by_guid(&l, 0, documentGuid);
    if (!it) { free(l.items); return fail(E_NOT_FOUND, "No such document."); }
    int project_id = it->project_id, id = it->id;
    free(l.items);
    int version = aaApi_NewDocumentVersionFromFile(project_id, id, NULL, checkinFile);
    if (!version) return fail(E_FILE, "The new version could not be made.");
    if (newGuid) *newGuid = document_guid(version);
    return 1;
}

/* document fields (as ProjectWise.NativeMethods.AADOC_PARAM); the mask says which are set */
typedef struct {
    uint32_t mask;
    GUID guid;
    const WCHAR *name, *desc, *file, *mimetype, *revision, *version;
    int32_t filetype, itemtype, application, department, wsprofile, shareable;
} document_fields_t;

BOOL aaApi_ModifyDocument2(const document_fields_t *f)
{
    static const char *keys[] = { "name", "description", NULL, "mimetype", "revision", "version" };
    char text[1024];
    list_t l = load();
    item_t *it = f ? by_guid(&l, 0, &f->guid) : NULL;
    if (!it) { free(l.items); return fail(E_NOT_FOUND, "No such document."); }
    item_t doc = *it;
    free(l.items);
    const WCHAR *texts[] = { f->name, f->desc, f->file, f->mimetype, f->revision, f->version };
    for (int i = 0; i < 6; ++i)
        if (keys[i] && (f->mask & (1u << i))) { to_utf8(texts[i], text, sizeof text); props_set(&doc.props, keys[i], text); }
    if (f->mask & 0x40) set_number(&doc.props, "filetype", f->filetype);
    if (f->mask & 0x80) set_number(&doc.props, "itemtype", f->itemtype);
    if (f->mask & 0x100) set_number(&doc.props, "application", f->application);
    if (f->mask & 0x200) set_number(&doc.props, "department", f->department);
    if (f->mask & 0x400) set_number(&doc.props, "wsprofile", f->wsprofile);
    if (f->mask & 0x800) set_number(&doc.props, "shareable", f->shareable);
    if (f->mask & 0x4) {
        char from[MAXP], to[MAXP];
        to_utf8(f->file, text, sizeof text);
        if (!*text || strchr(text, '/') || text[0] == '.') return fail(E_INVALID_ARG, "Not a valid file name.");
        doc_path(&doc, from, sizeof from);
        snprintf(to, sizeof to, "%s/%s", doc.folder, text);
        if (strcmp(from, to)) {
            if (!access(to, F_OK)) return fail(E_DUPLICATE_NAME, "A document with that file name exists in the project.");
            if (rename(from, to)) return fail(E_FILE, "The file could not be renamed.");
            remove(doc.props_path);
            snprintf(doc.props_path, sizeof doc.props_path, "%s/.docs/%s.props", doc.folder, text);
        }
    }
    return props_save(doc.props_path, &doc.props) ? 1 : fail(E_FILE, "The document could not be written.");
}

/* ---------- the server ---------- */

/* the data source's server version: "<root>/.server", version=<release>.<major>.<minor>.<subminor>; none where unset */
BOOL aaApi_GetServerVersion(uint32_t *release, uint32_t *major, uint32_t *minor, uint32_t *subMinor)
{
    char path[MAXP];
    props_t p;
    unsigned a, b, c, d;
    if (!root()) return fail(E_NO_ACTIVE_DATASOURCE, "No data source.");
    snprintf(path, sizeof path, "%s/.server", root());
    props_read(path, &p);
    if (sscanf(props_get(&p, "version"), "%u.%u.%u.%u", &a, &b, &c, &d) != 4) return fail(E_NOT_FOUND, "The server's version is unknown.");
    *release = a; *major = b; *minor = c; *subMinor = d;
    return 1;
}

/* ---------- monikers (dmscli.c makes and converts them; a moniker's handle is its address or its number) ---------- */

static int is_number(void *handle) { return moniker_resolve((intptr_t)handle) && (uintptr_t)handle < 4096; }

void *aaApi_CreateMoniker(void) { return calloc(1, sizeof(moniker_t)); }

void *aaApi_CopyMoniker(void *handle)
{
    const moniker_t *m = moniker_resolve((intptr_t)handle);
    moniker_t *copy;
    if (!m) { fail(E_INVALID_ARG, "Not a moniker."); return NULL; }
    copy = malloc(sizeof(moniker_t));
    *copy = *m;
    return copy;
}

/* a parsed moniker (a number) stays as it is: its number may be in use elsewhere */
BOOL aaApi_ClearMoniker(void *handle)
{
    if (!moniker_resolve((intptr_t)handle)) return fail(E_INVALID_ARG, "Not a moniker.");
    if (!is_number(handle)) memset(handle, 0, sizeof(moniker_t));
    return 1;
}

BOOL aaApi_DestroyMoniker(void *handle)
{
    if (!moniker_resolve((intptr_t)handle)) return fail(E_INVALID_ARG, "Not a moniker.");
    if (!is_number(handle)) free(handle);
    return 1;
}

/* the documents a moniker stands for: a project's documents, or the document itself ("<folder>/<file>", or the file
   name alone where flags ask for the name (2) only); one block of pointers and strings, freed by aaApi_Free */
BOOL aaApi_ExpandMoniker(void *handle, WCHAR ***strings, uint32_t *count, uint32_t flags)
{
    const moniker_t *m = moniker_resolve((intptr_t)handle);
    char text[2 * MAXP];
    size_t total = 0, used;
    char *block = NULL;
    if (!m) return fail(E_INVALID_ARG, "Not a moniker.");
    list_t l = load();
    for (int pass = 0; pass < 2; ++pass) {
        uint32_t n = 0;
        for (int i = 0; i < l.n; ++i) {
            item_t *it = &l.items[i];
            if (it->is_project || strcmp(it->folder, m->folder) || (!m->is_project && strcmp(it->file, m->file))) continue;
            if ((flags & 3) == 2) snprintf(text, sizeof text, "%s", it->file);
            else snprintf(text, sizeof text, "%s/%s", it->folder, it->file);
            if (pass == 0) { total += sizeof(WCHAR) * (strlen(text) + 1); ++n; continue; }
            ((WCHAR **)block)[n] = (WCHAR *)(block + used);
            utf8_to_utf16(text, (WCHAR *)(block + used), (int)(strlen(text) + 1));
            used += sizeof(WCHAR) * (strlen(text) + 1);
            ++n;
        }
        if (pass == 0) { block = malloc(sizeof(WCHAR *) * n + total + 1); used = sizeof(WCHAR *) * n; *count = n; }
    }
    free(l.items);
    *strings = (WCHAR **)block;
    return 1;
}

/* ---------- attributes: a document's "attr.<name>=<value>" properties, as the rows of one attribute table ---------- */

/* the table's columns: every attribute name that a document of the data source has, in order of name */
static void attribute_columns(buffer_t *b, const list_t *l, int table)
{
    b->table = table;
    for (int i = 0; i < l->n; ++i) {
        const props_t *p = &l->items[i].props;
        for (int k = 0; !l->items[i].is_project && k < p->n; ++k) {
            const char *name = p->key[k] + 5;
            int known = 0;
            if (strncmp(p->key[k], "attr.", 5) || !*name) continue;
            for (int c = 0; c < b->ncols && !known; ++c) known = !strcmp(b->cols[c], name);
            if (known) continue;
            b->cols = realloc(b->cols, sizeof *b->cols * (b->ncols + 1));
            snprintf(b->cols[b->ncols++], sizeof *b->cols, "%s", name);
        }
    }
    qsort(b->cols, b->ncols, sizeof *b->cols, by_name);
}

/* the columns of attribute table tableId (ProjectWise.LinkTableCol.Buffer properties) */
void *aaApi_SelectColumnsByTableDataBuffer(int tableId)
{
    buffer_t *b = new_buffer(BUF_COLUMN);
    list_t l = load();
    attribute_columns(b, &l, tableId);
    free(l.items);
    return b;
}

/* the attribute record (one row) of a document; none where it has no attributes */
void *aaApi_GUIDSelectLinkDataDataBuffer(int tableId, int connection, const GUID *objectGuid, int infoType, int category,
                                        const WCHAR *criteria, const int *columns, int columnCount, uint32_t headers)
{
    (void)connection; (void)infoType; (void)category; (void)criteria; (void)columns; (void)columnCount; (void)headers;
    buffer_t *b = new_buffer(BUF_LINKDATA);
    list_t l = load();
    item_t *doc = by_guid(&l, 0, objectGuid);
    attribute_columns(b, &l, tableId);
    if (!doc) fail(E_NOT_FOUND, "No such document.");
    else
        for (int k = 0; k < doc->props.n; ++k)
            if (!strncmp(doc->props.key[k], "attr.", 5)) { add(&b->rows, doc); break; }
    free(l.items);
    return b;
}

int aaApi_GetLinkDataDataBufferColumnCount(void *buffer)
{
    return mine(buffer) ? ((buffer_t *)buffer)->ncols : 0;
}

static buffer_t *link_data(void *buffer)
{
    buffer_t *b = buffer;
    return mine(buffer) && b->type == BUF_LINKDATA ? b : NULL;
}

/* a column's value in a row; the negative ids are the record's own times (CreateTime -6, UpdateTime -8) */
const WCHAR *aaApi_GetLinkDataDataBufferColumnValue(void *buffer, int index, int column)
{
    buffer_t *b = link_data(buffer);
    char key[160], value[MAXP] = "";
    item_t *it = b ? row(buffer, index) : NULL;
    if (!it) return NULL;
    if (column == -6 || column == -8) file_time(it, value, sizeof value);
    else if (column >= 0 && column < b->ncols) {
        snprintf(key, sizeof key, "attr.%s", b->cols[column]);
        snprintf(value, sizeof value, "%s", props_get(&it->props, key));
    }
    return text_result(value);
}

/* a row's numbers: ProjectId -2, DocumentId -3, AttributeId -4 (each document has one record), CreatorId -5 and
   UpdaterId -7 (the user who has the document out, else none) */
int aaApi_GetLinkDataDataBufferNumericColumnValue(void *buffer, int index, int propertyId)
{
    item_t *it = link_data(buffer) ? row(buffer, index) : NULL;
    if (!it) return 0;
    switch (propertyId) {
    case -2: return it->project_id;
    case -3: return it->id;
    case -4: return 1;
    case -5: case -7: return !strcmp(props_get(&it->props, "state"), "out") ? user_number(props_get(&it->props, "outuser")) : 0;
    }
    return 0;
}

/* column properties of the link data buffer (EnvAttr.Buffer) and of the column buffer (LinkTableCol.Buffer) */
const WCHAR *aaApi_GetLinkDataDataBufferStringProperty(void *buffer, int propertyId, int column)
{
    buffer_t *b = buffer;
    if (!mine(buffer) || column < 0 || column >= b->ncols) return NULL;
    return text_result(propertyId == 5 ? b->cols[column] : "");
}

int aaApi_GetLinkDataDataBufferNumericProperty(void *buffer, int propertyId, int column)
{
    buffer_t *b = buffer;
    if (!mine(buffer) || column < 0 || column >= b->ncols) return 0;
    switch (propertyId) {
    case 1: return b->table;
    case 2: return column + 1;
    case 3: return 12;      /* SQLDataType.WChar */
    case 4: return 1024;
    case 8: return 13;      /* NativeSQLDataType.VarWChar */
    }
    return 0;
}

/* ---------- audit trail ---------- */

static void guid_text(const GUID *g, char *out, int size)
{
    if (!g) { snprintf(out, size, "-"); return; }
    snprintf(out, size, "%08x-%04x-%04x-%02x%02x-%02x%02x%02x%02x%02x%02x", g->d1, g->d2, g->d3, g->d4[0], g->d4[1],
             g->d4[2], g->d4[3], g->d4[4], g->d4[5], g->d4[6], g->d4[7]);
}

/* a record of the data source's audit trail: a line of "<root>/.audittrail", tab-separated: time, user, object type,
   object GUID, action, comment, two numbers, a text and a GUID (- where none) */
BOOL aaApi_CreateAuditTrailRecordByGUID(int objectType, const GUID *object, int action, const WCHAR *comment, int param1,
                                        int param2, const WCHAR *text, const GUID *additional)
{
    char path[MAXP], c[1024], t[1024], g1[40], g2[40], when[32];
    time_t now = time(NULL);
    FILE *f;
    if (!root()) return fail(E_NO_ACTIVE_DATASOURCE, "No data source.");
    if (!object) return fail(E_INVALID_ARG, "An audit record names its object.");
    to_utf8(comment, c, sizeof c);
    to_utf8(text, t, sizeof t);
    guid_text(object, g1, sizeof g1);
    guid_text(additional, g2, sizeof g2);
    strftime(when, sizeof when, "%Y-%m-%d %H:%M:%S", localtime(&now));
    snprintf(path, sizeof path, "%s/.audittrail", root());
    f = fopen(path, "a");
    if (!f) return fail(E_FILE, "The audit trail could not be written.");
    fprintf(f, "%s\t%s\t%d\t%s\t%d\t%s\t%d\t%d\t%s\t%s\n", when, user(), objectType, g1, action, c, param1, param2, t, g2);
    return fclose(f) == 0 ? 1 : fail(E_FILE, "The audit trail could not be written.");
}
