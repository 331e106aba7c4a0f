/*
 * Stand-in for idodmacl, the DMS client's ODMA client library (added for the CAD plug-in, 111): its documents over
 * the folder-tree data source ($DMS_DATASOURCE; see stubs/native/dmscli/dmscli.c for its layout; user $DMS_USER,
 * default "user"). A document's ODMA id is ::ODMA\PWise\<document id>, a folder's ::ODMA\PWise\F<project id>; its
 * moniker pw:\\<data source folder name>\Documents\<folder path>\<file>. Local copies go to the working directory
 * ($DMS_WORKDIR, default $HOME/dms_work) as d<7-digit project id>/<file>, the folder names by which the plug-in
 * finds a local copy's DMS folder. Opening for write checks the document out (state=out, outuser=, outpath=);
 * saving copies the local file back (saves= counts it); closing checks it in, saving the local copy first when it
 * changed. The application's own document handles (currentDocumentSetID) are kept in memory. The selection dialog
 * picks the ODMA id that $ODMA_SELECT names when its file fits the dialog's filter, else it is cancelled. Strings
 * are UTF-16. Its folder selection dialog picks the folder that $ODMA_SELECT names. Only the functions that the
 * plug-ins' jobs call.
 */
#define _GNU_SOURCE
#include <ctype.h>
#include <dirent.h>
#include <fnmatch.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <unistd.h>

#include "../shared/datasource.h"

typedef uint16_t WCHAR;
#define MAXP 4096
#define PREFIX "::ODMA\\PWise\\"

/* ErrorCodes and item codes of odmaClient.cs */
enum { OK = 0, ERR_FAIL = -2, ERR_NOTFOUND = -186, ERR_NOTOPENED = -188, ERR_ACCESS = -190, ERR_OPEN = -199 };
enum { ODM_AUTHOR = 1, ODM_NAME = 2, ODM_TITLETEXT = 4, ODM_DMS_DEFINED = 5, ODM_CHECKEDOUTBY = 8, ODM_DOCVERSION = 15,
       ODM_PW_NAME = 0x10, ODM_PW_DESCRIPTION = 0x11, ODM_PW_MONIKER = 0x12 };
enum { OPEN_DEFAULT = 0, OPEN_READONLY = 1, OPEN_REFCOPY = 2, OPEN_READORWRITE = 3 };

/* ---------- strings ---------- */

static void narrow(const WCHAR *in, char *out, int size)
{
    int n = 0;
    for (; in && *in && n + 4 < size; ++in) {
        uint32_t c = *in;
        if (c < 0x80) out[n++] = (char)c;
        else if (c < 0x800) { out[n++] = 0xC0 | (c >> 6); out[n++] = 0x80 | (c & 0x3F); }
        else { out[n++] = 0xE0 | (c >> 12); out[n++] = 0x80 | ((c >> 6) & 0x3F); out[n++] = 0x80 | (c & 0x3F); }
    }
    out[n] = 0;
}

static void widen(const char *in, WCHAR *out, int size)
{
    int n = 0;
    const unsigned char *s = (const unsigned char *)in;
    if (!out || size <= 0) return;
    while (*s && n + 1 < size) {
        uint32_t c = *s++;
        if (c >= 0xE0 && s[0] && s[1]) { c = ((c & 0x0F) << 12) | ((s[0] & 0x3F) << 6) | (s[1] & 0x3F); s += 2; }
        else if (c >= 0xC0 && s[0]) { c = ((c & 0x1F) << 6) | (s[0] & 0x3F); s += 1; }
        out[n++] = (WCHAR)c;
    }
    out[n] = 0;
}

static const char *base_name(const char *path)
{
    const char *a = strrchr(path, '/'), *b = strrchr(path, '\\');
    const char *p = a > b ? a : b;
    return p ? p + 1 : path;
}

/* ---------- the data source ---------- */

typedef struct { int id, project_id; char folder[MAXP]; char file[512]; } doc_t;

static const char *root(void) { const char *r = getenv("DMS_DATASOURCE"); return r && *r ? r : NULL; }
static const char *user(void) { const char *u = getenv("DMS_USER"); return u && *u ? u : "user"; }

static void doc_props_path(const doc_t *d, char *out, int size) { snprintf(out, size, "%s/.docs/%s.props", d->folder, d->file); }
static void doc_file(const doc_t *d, char *out, int size) { snprintf(out, size, "%s/%s", d->folder, d->file); }

static int project_id_of(const char *folder)
{
    char pf[MAXP];
    props_t p;
    snprintf(pf, sizeof pf, "%s/.project", folder);
    props_read(pf, &p);
    return atoi(props_get(&p, "id"));
}

/* Looks for a document by id (id > 0), or by project id and file name; or, with want_folder, for the project's
 * folder (into d->folder). Returns 1 when found. */
static int walk(const char *folder, int project_id, int id, int want_project, const char *file, int want_folder, doc_t *d)
{
    char path[MAXP];
    DIR *dir = opendir(folder);
    struct dirent *e;
    int found = 0;
    if (!dir) return 0;
    while (!found && (e = readdir(dir))) {
        struct stat st;
        if (e->d_name[0] == '.') continue;
        snprintf(path, sizeof path, "%s/%s", folder, e->d_name);
        if (stat(path, &st)) continue;
        if (S_ISDIR(st.st_mode)) {
            int pid = project_id_of(path);
            if (want_folder && pid == want_project) { snprintf(d->folder, sizeof d->folder, "%s", path); d->project_id = pid; found = 1; }
            else found = walk(path, pid, id, want_project, file, want_folder, d);
        } else if (project_id > 0 && !want_folder) {
            char pp[MAXP];
            props_t p;
            snprintf(pp, sizeof pp, "%s/.docs/%s.props", folder, e->d_name);
            props_read(pp, &p);
            if ((id > 0 && atoi(props_get(&p, "id")) == id) ||
                (id <= 0 && project_id == want_project && file && !strcasecmp(file, e->d_name))) {
                d->id = atoi(props_get(&p, "id"));
                d->project_id = project_id;
                snprintf(d->folder, sizeof d->folder, "%s", folder);
                snprintf(d->file, sizeof d->file, "%s", e->d_name);
                found = 1;
            }
        }
    }
    closedir(dir);
    return found;
}

static int find_doc(int id, doc_t *d) { return root() && id > 0 && walk(root(), 0, id, 0, NULL, 0, d); }
static int find_in_folder(int project_id, const char *file, doc_t *d) { return root() && walk(root(), 0, 0, project_id, file, 0, d); }
static int find_folder(int project_id, doc_t *d) { return root() && project_id > 0 && walk(root(), 0, 0, project_id, NULL, 1, d); }

static int parse_odmaid(const char *odmaid, int *is_folder)
{
    size_t n = strlen(PREFIX);
    if (strncmp(odmaid, PREFIX, n)) return 0;
    *is_folder = odmaid[n] == 'F';
    return atoi(odmaid + n + (*is_folder ? 1 : 0));
}

static int doc_by_odmaid(const WCHAR *odmaidW, doc_t *d)
{
    char odmaid[MAXP];
    int is_folder = 0, id;
    narrow(odmaidW, odmaid, sizeof odmaid);
    id = parse_odmaid(odmaid, &is_folder);
    return !is_folder && find_doc(id, d);
}

/* a DMS folder's working folder: d<7-digit project id> in the working directory */
static void work_folder(int project_id, char *out, int size)
{
    const char *w = getenv("DMS_WORKDIR");
    char dir[MAXP];
    if (w && *w) snprintf(dir, sizeof dir, "%s", w);
    else snprintf(dir, sizeof dir, "%s/dms_work", getenv("HOME") ? getenv("HOME") : "/tmp");
    snprintf(out, size, "%s/d%07d", dir, project_id);
}

static void local_path(const doc_t *d, char *out, int size)
{
    char dir[MAXP];
    work_folder(d->project_id, dir, sizeof dir);
    snprintf(out, size, "%s/%s", dir, d->file);
}

/* a local copy's document: its folder is d<7 digits> (or dms<5 digits>) after the project id */
static int doc_by_local_path(const char *path, doc_t *d)
{
    char dir[MAXP];
    const char *name;
    int pid = 0;
    snprintf(dir, sizeof dir, "%s", path);
    for (char *p = dir; *p; ++p) if (*p == '\\') *p = '/';
    if (!strrchr(dir, '/')) return 0;
    *strrchr(dir, '/') = 0;
    name = base_name(dir);
    if (!strncasecmp(name, "dms", 3)) pid = atoi(name + 3);
    else if (tolower((unsigned char)name[0]) == 'd') pid = atoi(name + 1);
    return pid > 0 && find_in_folder(pid, base_name(path), d);
}

/* copy_file (shared/datasource.c) onto a local copy that may be read-only */
static int copy_writable(const char *from, const char *to)
{
    if (access(from, R_OK)) return 0;
    chmod(to, 0666);
    return copy_file(from, to);
}

static void moniker(const doc_t *d, int folder_only, char *out, int size)
{
    char rel[MAXP];
    snprintf(rel, sizeof rel, "%s", d->folder + strlen(root()));
    for (char *p = rel; *p; ++p) if (*p == '/') *p = '\\';
    snprintf(out, size, "pw:\\\\%s\\Documents%s%s%s", base_name(root()), rel, folder_only ? "" : "\\", folder_only ? "" : d->file);
}

/* ---------- the documents the application has open ---------- */

typedef struct { intptr_t handle; int id; int read_only; char local[MAXP]; } open_t;
static open_t s_open[256];
static int s_count;
static int s_current = -1, s_stack[64], s_depth;

static open_t *by_handle(intptr_t handle)
{
    for (int i = 0; i < s_count; ++i) if (s_open[i].handle == handle && handle) return &s_open[i];
    return NULL;
}

static open_t *by_local(const char *path)
{
    for (int i = 0; i < s_count; ++i) if (!strcasecmp(s_open[i].local, path)) return &s_open[i];
    return NULL;
}

static void forget(open_t *o) { *o = s_open[--s_count]; s_current = -1; }

static int info(const doc_t *d, int type, const WCHAR *request, WCHAR *buf, int size)
{
    char key[64], value[MAXP], pp[MAXP];
    props_t p;
    narrow(request, key, sizeof key);
    doc_props_path(d, pp, sizeof pp);
    props_read(pp, &p);
    if ((type == ODM_DMS_DEFINED || type == ODM_PW_MONIKER) && !strcmp(key, "DOC_FOLDER_ODMAID"))
        snprintf(value, sizeof value, PREFIX "F%d", d->project_id);
    else if (type == ODM_DMS_DEFINED || type == ODM_PW_MONIKER) moniker(d, 0, value, sizeof value);
    else if (type == ODM_NAME || type == ODM_PW_NAME) snprintf(value, sizeof value, "%s", *props_get(&p, "name") ? props_get(&p, "name") : d->file);
    else if (type == ODM_TITLETEXT || type == ODM_PW_DESCRIPTION) snprintf(value, sizeof value, "%s", props_get(&p, "description"));
    else if (type == ODM_AUTHOR) snprintf(value, sizeof value, "%s", props_get(&p, "author"));
    else if (type == ODM_DOCVERSION) snprintf(value, sizeof value, "%s", props_get(&p, "version"));
    else if (type == ODM_CHECKEDOUTBY) snprintf(value, sizeof value, "%s", !strcmp(props_get(&p, "state"), "out") ? props_get(&p, "outuser") : "");
    else return ERR_FAIL;
    widen(value, buf, size);
    return OK;
}

static void set_info(const doc_t *d, int type, const WCHAR *valueW)
{
    char value[1024], pp[MAXP];
    const char *key = type == ODM_NAME || type == ODM_PW_NAME ? "name"
                    : type == ODM_TITLETEXT || type == ODM_PW_DESCRIPTION ? "description"
                    : type == ODM_AUTHOR ? "author" : NULL;
    props_t p;
    if (!key) return;   /* the other items are the DMS's own */
    narrow(valueW, value, sizeof value);
    doc_props_path(d, pp, sizeof pp);
    props_read(pp, &p);
    props_set(&p, key, value);
    props_write(pp, &p);
}

/* fetches the document; for write, checks it out to the user unless someone else has it */
static int fetch(const doc_t *d, int *mode, char *local, int size)
{
    char pp[MAXP], file[MAXP];
    props_t p;
    doc_props_path(d, pp, sizeof pp);
    props_read(pp, &p);
    doc_file(d, file, sizeof file);
    local_path(d, local, size);
    if (*mode == OPEN_DEFAULT || *mode == OPEN_READORWRITE) {
        int mine = strcmp(props_get(&p, "state"), "out") || !strcmp(props_get(&p, "outuser"), user());
        if (!mine && *mode == OPEN_DEFAULT) return ERR_ACCESS;
        if (mine) {
            if (!copy_writable(file, local)) return ERR_OPEN;
            props_set(&p, "state", "out");
            props_set(&p, "outuser", user());
            props_set(&p, "outpath", local);
            props_write(pp, &p);
            return OK;
        }
        *mode = OPEN_READONLY;
    }
    if (!copy_writable(file, local)) return ERR_OPEN;
    if (*mode == OPEN_READONLY) chmod(local, 0444);
    return OK;
}

/* 1 when the two files hold the same bytes */
static int same_content(const char *a, const char *b)
{
    FILE *fa = fopen(a, "rb"), *fb = fopen(b, "rb");
    int ca, cb, same = fa && fb;
    while (same && (ca = getc(fa)) == (cb = getc(fb)) && ca != EOF) {}
    same = same && ca == cb;
    if (fa) fclose(fa);
    if (fb) fclose(fb);
    return same;
}

/* saves the local copy back to the data source; with check_in the document is checked in, and saved only when its
 * local copy changed */
static int store(open_t *o, int check_in)
{
    doc_t d;
    char pp[MAXP], file[MAXP], num[32];
    props_t p;
    if (!find_doc(o->id, &d)) return ERR_NOTFOUND;
    doc_props_path(&d, pp, sizeof pp);
    props_read(pp, &p);
    if (o->read_only || strcmp(props_get(&p, "state"), "out") || strcmp(props_get(&p, "outuser"), user()))
        return check_in ? OK : ERR_ACCESS;
    doc_file(&d, file, sizeof file);
    if (!check_in || !same_content(o->local, file)) {
        if (!copy_writable(o->local, file)) return ERR_FAIL;
        snprintf(num, sizeof num, "%d", atoi(props_get(&p, "saves")) + 1);
        props_set(&p, "saves", num);
    }
    if (check_in) {
        props_set(&p, "state", "in");
        props_set(&p, "outuser", "");
        props_set(&p, "outpath", "");
    }
    props_write(pp, &p);
    return OK;
}

int odmaClient_documentOpenW(const WCHAR *odmaid, WCHAR *path, int size, int silent, int *mode, int type)
{
    doc_t d;
    char local[MAXP];
    int ret;
    if (!doc_by_odmaid(odmaid, &d)) return ERR_NOTFOUND;
    local_path(&d, local, sizeof local);
    if (by_local(local)) {   /* already open: its local copy as it is */
        widen(local, path, size);
        s_current = (int)(by_local(local) - s_open);
        return OK;
    }
    ret = fetch(&d, mode, local, sizeof local);
    if (ret != OK) return ret;
    widen(local, path, size);
    if (*mode == OPEN_REFCOPY) return OK;   /* a reference copy is not an open document */
    if (!by_local(local) && s_count < 256) {
        open_t o = { 0, d.id, *mode == OPEN_READONLY, "" };
        snprintf(o.local, sizeof o.local, "%s", local);
        s_open[s_count++] = o;
    }
    s_current = (int)(by_local(local) - s_open);
    return OK;
}

/* gives the application's handle to the document open at path (opened last, or a local copy of a DMS document) */
void odmaClient_currentDocumentSetIDW(intptr_t handle, const WCHAR *pathW)
{
    char path[MAXP];
    open_t *o;
    doc_t d;
    narrow(pathW, path, sizeof path);
    o = by_local(path);
    if (!o && doc_by_local_path(path, &d) && s_count < 256) {
        open_t n = { 0, d.id, access(path, W_OK) != 0, "" };
        snprintf(n.local, sizeof n.local, "%s", path);
        s_open[s_count] = n;
        o = &s_open[s_count++];
    }
    if (o) { o->handle = handle; s_current = (int)(o - s_open); }
}

void odmaClient_PushCurrentDocument(void) { if (s_depth < 64) s_stack[s_depth++] = s_current; }
void odmaClient_PopCurrentDocument(void) { if (s_depth > 0) s_current = s_stack[--s_depth]; }

int odmaClient_documentGetIDAndPathW(intptr_t handle, WCHAR *id, int idSize, WCHAR *path, int pathSize)
{
    char odmaid[64];
    open_t *o = by_handle(handle);
    if (!o) return ERR_NOTOPENED;
    snprintf(odmaid, sizeof odmaid, PREFIX "%d", o->id);
    widen(odmaid, id, idSize);
    widen(o->local, path, pathSize);
    return OK;
}

int odmaClient_documentGetInfoW(intptr_t handle, int type, WCHAR *buf, int size)
{
    doc_t d;
    open_t *o = by_handle(handle);
    if (!o || !find_doc(o->id, &d)) return ERR_NOTOPENED;
    return info(&d, type, buf, buf, size);
}

int odmaClient_odmaDocumentGetInfoW(const WCHAR *odmaid, int type, WCHAR *buf, int size)
{
    doc_t d;
    if (!doc_by_odmaid(odmaid, &d)) return ERR_NOTFOUND;
    return info(&d, type, buf, buf, size);
}

void odmaClient_odmaDocumentSetInfoW(const WCHAR *odmaid, int type, const WCHAR *value)
{
    doc_t d;
    if (doc_by_odmaid(odmaid, &d)) set_info(&d, type, value);
}

unsigned int odmaClient_documentSetInfoW(intptr_t handle, int type, const WCHAR *value)
{
    doc_t d;
    open_t *o = by_handle(handle);
    if (!o || !find_doc(o->id, &d)) return (unsigned int)ERR_NOTOPENED;
    set_info(&d, type, value);
    return OK;
}

int odmaClient_documentSave(intptr_t handle, int allowSaveAs, int forceUpdateServerCopy, int showCommentDlg)
{
    open_t *o = by_handle(handle);
    return o ? store(o, 0) : ERR_NOTOPENED;
}

unsigned int odmaClient_documentClose(intptr_t handle)
{
    open_t *o = by_handle(handle);
    int ret;
    if (!o) return (unsigned int)ERR_NOTOPENED;
    ret = store(o, 1);
    forget(o);
    return (unsigned int)ret;
}

unsigned int odmaClient_documentCloseSilent(intptr_t handle) { return odmaClient_documentClose(handle); }

unsigned int odmaClient_odmaDocumentCloseW(const WCHAR *odmaid, int silent)
{
    doc_t d;
    if (!doc_by_odmaid(odmaid, &d)) return (unsigned int)ERR_NOTFOUND;
    for (int i = 0; i < s_count; ++i)
        if (s_open[i].id == d.id) { int ret = store(&s_open[i], 1); forget(&s_open[i]); return (unsigned int)ret; }
    return (unsigned int)ERR_NOTOPENED;
}

/* deletes the document from the data source (a sheet set closed with delete) */
unsigned int odmaClient_documentDelete(intptr_t handle)
{
    doc_t d;
    char file[MAXP], pp[MAXP];
    open_t *o = by_handle(handle);
    if (!o || !find_doc(o->id, &d)) return (unsigned int)ERR_NOTOPENED;
    doc_file(&d, file, sizeof file);
    doc_props_path(&d, pp, sizeof pp);
    remove(file);
    remove(pp);
    forget(o);
    return OK;
}

unsigned int odmaClient_haveDocumentsToClose(void) { return s_count > 0; }

unsigned int odmaClient_documentsCloseAll(void)
{
    while (s_count > 0) { store(&s_open[0], 1); forget(&s_open[0]); }
    return OK;
}

unsigned int odmaClient_getDocumentPathByOdmaId(const WCHAR *odmaid, WCHAR *path, int size)
{
    doc_t d;
    char local[MAXP];
    if (!doc_by_odmaid(odmaid, &d)) return (unsigned int)ERR_NOTFOUND;
    local_path(&d, local, sizeof local);
    if (access(local, F_OK)) return (unsigned int)ERR_NOTFOUND;
    widen(local, path, size);
    return OK;
}

/* 1 when the folder holds a document of that file name (the caller may pass a full path) */
unsigned int odmaClient_odmaFindDocumentInFolderW(int folderId, const WCHAR *fileNameW, WCHAR *odmaid)
{
    doc_t d;
    char name[MAXP], id[64];
    narrow(fileNameW, name, sizeof name);
    if (!find_in_folder(folderId, base_name(name), &d)) return 0;
    snprintf(id, sizeof id, PREFIX "%d", d.id);
    widen(id, odmaid, 255);
    return 1;
}

int odmaClient_odmaGetFolderODMAIDW(int folderId, WCHAR *odmaid, int size)
{
    doc_t d;
    char id[64];
    if (!find_folder(folderId, &d)) return 0;
    snprintf(id, sizeof id, PREFIX "F%d", folderId);
    widen(id, odmaid, size);
    return 1;
}

/* a folder's name, description, moniker, or (ODM_DMS_DEFINED, request ODM_PW_FULLPATH) its working folder */
int odmaClient_odmaFolderGetInfoW(const WCHAR *odmaidW, int type, WCHAR *buf, int size)
{
    doc_t d;
    char odmaid[MAXP], value[MAXP], pf[MAXP], request[64];
    int is_folder = 0;
    props_t p;
    narrow(odmaidW, odmaid, sizeof odmaid);
    narrow(buf, request, sizeof request);
    if (!find_folder(parse_odmaid(odmaid, &is_folder), &d) || !is_folder) return ERR_NOTFOUND;
    snprintf(pf, sizeof pf, "%s/.project", d.folder);
    props_read(pf, &p);
    if (type == ODM_DMS_DEFINED && !strcmp(request, "ODM_PW_FULLPATH")) work_folder(d.project_id, value, sizeof value);
    else if (type == ODM_NAME || type == ODM_PW_NAME) snprintf(value, sizeof value, "%s", *props_get(&p, "name") ? props_get(&p, "name") : base_name(d.folder));
    else if (type == ODM_TITLETEXT || type == ODM_PW_DESCRIPTION) snprintf(value, sizeof value, "%s", props_get(&p, "description"));
    else moniker(&d, 1, value, sizeof value);
    widen(value, buf, size);
    return OK;
}

/* The client's folder selection dialog, answered as a user choosing the folder that $ODMA_SELECT names
 * (::ODMA\PWise\F<project id>), else cancelled. With flags bit 1 the folder's documents are fetched into its working
 * folder (read-only copies). */
unsigned int odmaClient_odmaSelectFolderW(WCHAR *folderOdmaId, unsigned int *flags)
{
    const char *choice = getenv("ODMA_SELECT");
    char path[MAXP];
    int is_folder = 0, pid = choice ? parse_odmaid(choice, &is_folder) : 0;
    doc_t folder, d;
    DIR *dir;
    struct dirent *e;
    if (!is_folder || !find_folder(pid, &folder)) return 2;
    widen(choice, folderOdmaId, 255);
    if (!(*flags & 1) || !(dir = opendir(folder.folder))) return OK;
    while ((e = readdir(dir)))
        if (e->d_name[0] != '.' && find_in_folder(pid, e->d_name, &d)) {
            int mode = OPEN_READONLY;
            fetch(&d, &mode, path, sizeof path);
        }
    closedir(dir);
    return OK;
}

int odmaClient_GetOdmaIdByLocalPath(const WCHAR *pathW, WCHAR *odmaid)
{
    char path[MAXP], id[64];
    open_t *o;
    doc_t d;
    narrow(pathW, path, sizeof path);
    o = by_local(path);
    if (o) d.id = o->id;
    else if (!doc_by_local_path(path, &d)) return 0;
    snprintf(id, sizeof id, PREFIX "%d", d.id);
    widen(id, odmaid, 255);
    return 1;
}

int odmaClient_odmaDocumentUpdateLocalCopy(const WCHAR *odmaid, WCHAR *fileName, int updateReferences)
{
    doc_t d;
    char local[MAXP], file[MAXP];
    if (!doc_by_odmaid(odmaid, &d)) return ERR_NOTFOUND;
    local_path(&d, local, sizeof local);
    doc_file(&d, file, sizeof file);
    if (!copy_writable(file, local)) return ERR_FAIL;
    widen(local, fileName, 255);
    return OK;
}

/* The client takes a pending WM_QUIT out of the host's message queue before the plug-in closes its documents;
 * the host stand-ins have no message queue, so there is none to take. */
void odmaClient_RemoveWM_Quit(void)
{
}

/* ---------- new documents ---------- */

static int next_id(const char *folder)
{
    char path[MAXP];
    int max = 0;
    DIR *dir = opendir(folder);
    struct dirent *e;
    if (!dir) return 0;
    while ((e = readdir(dir))) {
        struct stat st;
        if (e->d_name[0] == '.') continue;
        snprintf(path, sizeof path, "%s/%s", folder, e->d_name);
        if (stat(path, &st)) continue;
        if (S_ISDIR(st.st_mode)) { int n = next_id(path); if (n - 1 > max) max = n - 1; }
        else {
            char pp[MAXP];
            props_t p;
            snprintf(pp, sizeof pp, "%s/.docs/%s.props", folder, e->d_name);
            props_read(pp, &p);
            if (atoi(props_get(&p, "id")) > max) max = atoi(props_get(&p, "id"));
        }
    }
    closedir(dir);
    return max + 1;
}

/* an empty file: the document of a local file not written yet (a package packed after its document is made), which
 * takes the file when it is saved */
static int new_file(const char *path)
{
    FILE *f = fopen(path, "w");
    return f && !fclose(f);
}

/* the document that the pending new document (ODMA id ::ODMA\PWise\0, not in the data source) would take the place of */
static int s_pending;

/* a new document in the DMS folder of the local file's folder, holding the local file (the caller names and saves
 * it); its ODMA id goes to docOdmaID. Where the folder holds a document of that file name already, the new document
 * is pending: it names no document until a save-as that uses an existing document makes it that one. */
int odmaClient_NewDocumentW(WCHAR *docOdmaID, unsigned int flags, const WCHAR *format, const WCHAR *locationW)
{
    char location[MAXP], dir[MAXP], file[MAXP], pp[MAXP], num[32], id[64];
    doc_t folder, existing;
    const char *name;
    int pid = 0;
    props_t p = { 0 };
    narrow(locationW, location, sizeof location);
    snprintf(dir, sizeof dir, "%s", location);
    if (!strrchr(dir, '/')) return ERR_FAIL;
    *strrchr(dir, '/') = 0;
    name = base_name(dir);
    if (!strncasecmp(name, "dms", 3)) pid = atoi(name + 3);
    else if (tolower((unsigned char)name[0]) == 'd') pid = atoi(name + 1);
    if (!find_folder(pid, &folder)) return ERR_NOTFOUND;
    if (find_in_folder(pid, base_name(location), &existing)) {
        s_pending = existing.id;
        widen(PREFIX "0", docOdmaID, 255);
        return OK;
    }
    snprintf(file, sizeof file, "%s/%s", folder.folder, base_name(location));
    if (access(location, F_OK) == 0 ? !copy_writable(location, file) : !new_file(file)) return ERR_FAIL;
    snprintf(pp, sizeof pp, "%s/.docs", folder.folder);
    mkdir(pp, 0777);
    snprintf(pp, sizeof pp, "%s/.docs/%s.props", folder.folder, base_name(location));
    snprintf(num, sizeof num, "%d", next_id(root()));
    props_set(&p, "id", num);
    props_set(&p, "version", "1");
    props_set(&p, "state", "in");
    props_write(pp, &p);
    snprintf(id, sizeof id, PREFIX "%s", num);
    widen(id, docOdmaID, 255);
    return OK;
}

/* stores the document's local copy in the data source; the saved document's ODMA id goes to newOdmaId. The pending
 * new document is saved as the existing one where type (DocumentSaveAsType) uses it, over it where it allows that. */
unsigned int odmaClient_odmaDocumentSaveAsW(const WCHAR *odmaid, WCHAR *newOdmaId, int silent, int type)
{
    doc_t d;
    char local[MAXP], file[MAXP], id[64];
    int pending;
    narrow(odmaid, id, sizeof id);
    pending = !strcmp(id, PREFIX "0");
    if (pending ? type == 0 || !find_doc(s_pending, &d) : !doc_by_odmaid(odmaid, &d)) return (unsigned int)ERR_NOTFOUND;
    local_path(&d, local, sizeof local);
    doc_file(&d, file, sizeof file);
    if ((!pending || type == 1) && access(local, F_OK) == 0 && !copy_writable(local, file)) return (unsigned int)ERR_FAIL;
    snprintf(id, sizeof id, PREFIX "%d", d.id);
    widen(id, newOdmaId, 255);
    return OK;
}

/* ---------- check-out (locks) ---------- */

/* checks the document out as a document the client has open, which its close checks in */
int odmaClient_odmaDocumentLockW(const WCHAR *odmaid, int flags)
{
    WCHAR path[MAXP];
    int mode = OPEN_DEFAULT;
    return odmaClient_documentOpenW(odmaid, path, MAXP, 1, &mode, 0);
}

int odmaClient_documentLock(intptr_t handle, int flags)
{
    doc_t d;
    char pp[MAXP];
    props_t p;
    open_t *o = by_handle(handle);
    if (!o || !find_doc(o->id, &d)) return ERR_NOTOPENED;
    doc_props_path(&d, pp, sizeof pp);
    props_read(pp, &p);
    if (!strcmp(props_get(&p, "state"), "out") && strcmp(props_get(&p, "outuser"), user())) return ERR_ACCESS;
    props_set(&p, "state", "out");
    props_set(&p, "outuser", user());
    props_set(&p, "outpath", o->local);
    props_write(pp, &p);
    o->read_only = 0;
    return OK;
}

/* Free (1) gives the document back unchanged, Checkin (2, 3) stores the local copy first */
int odmaClient_documentUnlock(intptr_t handle, int type, int flags)
{
    doc_t d;
    char pp[MAXP];
    props_t p;
    open_t *o = by_handle(handle);
    if (!o || !find_doc(o->id, &d)) return ERR_NOTOPENED;
    if (type >= 2) return store(o, 1);
    doc_props_path(&d, pp, sizeof pp);
    props_read(pp, &p);
    if (strcmp(props_get(&p, "outuser"), user())) return OK;
    props_set(&p, "state", "in");
    props_set(&p, "outuser", "");
    props_set(&p, "outpath", "");
    props_write(pp, &p);
    return OK;
}

/* ---------- references: lines ref.<element id>=<document id> of the master's properties ---------- */

static int master_props(intptr_t handle, char *pp, int size, props_t *p, doc_t *master)
{
    open_t *o = by_handle(handle);
    if (!o || !find_doc(o->id, master)) return 0;
    doc_props_path(master, pp, size);
    props_read(pp, p);
    return 1;
}

static int reference_of(intptr_t handle, uint64_t element, const WCHAR *refPathW, doc_t *ref)
{
    char pp[MAXP], key[64], path[MAXP];
    props_t p;
    doc_t master;
    if (!master_props(handle, pp, sizeof pp, &p, &master)) return 0;
    snprintf(key, sizeof key, "ref.%llu", (unsigned long long)element);
    if (*props_get(&p, key)) return find_doc(atoi(props_get(&p, key)), ref);
    narrow(refPathW, path, sizeof path);   /* no element id: the reference of that file name */
    for (int i = 0; i < p.n; ++i)
        if (!strncmp(p.key[i], "ref.", 4) && find_doc(atoi(p.val[i]), ref) && !strcasecmp(ref->file, base_name(path))) return 1;
    return 0;
}

static unsigned int attach(const char *pp, props_t *p, uint64_t element, int id)
{
    char key[64], num[32];
    snprintf(key, sizeof key, "ref.%llu", (unsigned long long)element);
    snprintf(num, sizeof num, "%d", id);
    props_set(p, key, num);
    props_write(pp, p);
    return OK;
}

unsigned int odmaClient_documentReferenceAttachW(intptr_t handle, const WCHAR *odmaid, uint64_t element, int type, int masterModel, int model)
{
    char pp[MAXP];
    props_t p;
    doc_t master, ref;
    if (!master_props(handle, pp, sizeof pp, &p, &master) || !doc_by_odmaid(odmaid, &ref)) return (unsigned int)ERR_NOTFOUND;
    return attach(pp, &p, element, ref.id);
}

unsigned int odmaClient_odmaDocumentReferenceAttachW(const WCHAR *masterOdmaId, const WCHAR *odmaid, uint64_t element, int type, int masterModel, int model)
{
    char pp[MAXP];
    props_t p;
    doc_t master, ref;
    if (!doc_by_odmaid(masterOdmaId, &master) || !doc_by_odmaid(odmaid, &ref)) return (unsigned int)ERR_NOTFOUND;
    doc_props_path(&master, pp, sizeof pp);
    props_read(pp, &p);
    return attach(pp, &p, element, ref.id);
}

/* the client's selection dialog, answered as a user choosing the document of that file name beside the master */
unsigned int odmaClient_documentReferenceAttachSelectedW(intptr_t handle, uint64_t element, int type, const WCHAR *fileNameW, int64_t masterModel, int64_t model)
{
    char pp[MAXP], name[MAXP];
    props_t p;
    doc_t master, ref;
    narrow(fileNameW, name, sizeof name);
    if (!master_props(handle, pp, sizeof pp, &p, &master)) return (unsigned int)ERR_NOTOPENED;
    if (!find_in_folder(master.project_id, base_name(name), &ref)) return (unsigned int)-185;   /* NotSelected */
    return attach(pp, &p, element, ref.id);
}

unsigned int odmaClient_documentReferenceDetachW(intptr_t handle, const WCHAR *refPath, uint64_t element)
{
    char pp[MAXP], key[64];
    props_t p;
    doc_t master;
    if (!master_props(handle, pp, sizeof pp, &p, &master)) return (unsigned int)ERR_NOTOPENED;
    snprintf(key, sizeof key, "ref.%llu", (unsigned long long)element);
    for (int i = 0; i < p.n; ++i)
        if (!strcmp(p.key[i], key)) { --p.n; memmove(&p.key[i], &p.key[p.n], sizeof p.key[0]); memmove(&p.val[i], &p.val[p.n], sizeof p.val[0]); }
    props_write(pp, &p);
    return OK;
}

unsigned int odmaClient_documentReferenceGetODMAIDW(intptr_t handle, uint64_t element, const WCHAR *refPath, WCHAR *odmaid, int size)
{
    doc_t ref;
    char id[64];
    if (!reference_of(handle, element, refPath, &ref)) return (unsigned int)ERR_NOTFOUND;
    snprintf(id, sizeof id, PREFIX "%d", ref.id);
    widen(id, odmaid, size);
    return OK;
}

unsigned int odmaClient_documentReferenceGetFullPathW(intptr_t handle, uint64_t element, const WCHAR *refPath, WCHAR *fullPath, int size)
{
    doc_t ref;
    char local[MAXP];
    if (!reference_of(handle, element, refPath, &ref)) return (unsigned int)ERR_NOTFOUND;
    local_path(&ref, local, sizeof local);
    widen(local, fullPath, size);
    return OK;
}

/* fetches the reference's copy (unless asked not to) and gives its local path */
unsigned int odmaClient_documentReferenceOpenW(intptr_t handle, const WCHAR *sourceRefPath, WCHAR *refPath, int size, uint64_t element,
                                               void *ptr, int depth, int type, int openNonSelected, int allowReload, int doNotFetch, int noProgress)
{
    doc_t ref;
    char local[MAXP];
    int mode = OPEN_REFCOPY;
    if (!reference_of(handle, element, sourceRefPath, &ref)) return (unsigned int)ERR_NOTFOUND;
    if (doNotFetch) local_path(&ref, local, sizeof local);
    else if (fetch(&ref, &mode, local, sizeof local) != OK) return (unsigned int)ERR_OPEN;
    widen(local, refPath, size);
    return OK;
}

/* opens the reference (a sheet) as a document of its own, for write unless it is asked read-only or is out to another */
unsigned int odmaClient_OpenReferenceAsNewDocumentW(intptr_t handle, uint64_t element, const WCHAR *refPath, int *readOnly)
{
    doc_t ref;
    char id[64];
    WCHAR odmaid[64], path[MAXP];
    int mode = *readOnly ? OPEN_READONLY : OPEN_READORWRITE, ret;
    if (!reference_of(handle, element, refPath, &ref)) return (unsigned int)ERR_NOTFOUND;
    snprintf(id, sizeof id, PREFIX "%d", ref.id);
    widen(id, odmaid, 64);
    ret = odmaClient_documentOpenW(odmaid, path, MAXP, 1, &mode, 0);
    *readOnly = mode == OPEN_READONLY;
    return (unsigned int)ret;
}

/* 1 when the file name fits one of the filter's patterns (separated by ; or |), or there is no filter */
static int fits(const char *file, const WCHAR *filterW)
{
    char filter[MAXP];
    narrow(filterW, filter, sizeof filter);
    if (!*filter) return 1;
    for (char *pattern = strtok(filter, ";|"); pattern; pattern = strtok(NULL, ";|"))
        if (!fnmatch(pattern, file, FNM_CASEFOLD)) return 1;
    return 0;
}

/* The client's document selection dialog, answered as the user would: it lists the documents that fit its filter
 * and picks the one whose ODMA id $ODMA_SELECT names (the host's or test's choice) and opens it; without one, or
 * with one the list does not show, the user cancels (ODMACL_Cancel). */
unsigned int odmaClient_documentSelectAndOpenW(WCHAR *path, int size, int *mode, int type, const WCHAR *title, const WCHAR *filter)
{
    const char *choice = getenv("ODMA_SELECT");
    WCHAR odmaid[MAXP];
    doc_t d;
    if (!choice || !*choice) return 2;
    widen(choice, odmaid, MAXP);
    if (!doc_by_odmaid(odmaid, &d) || !fits(d.file, filter)) return 2;
    return (unsigned int)odmaClient_documentOpenW(odmaid, path, size, 1, mode, type);
}
