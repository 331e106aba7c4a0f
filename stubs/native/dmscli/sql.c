/*
 * Stand-in for dmscli's SQL statements and project properties (aaApi_SqlSelectDataBuffer, aaApi_SqlSelectDataBufGet*,
 * aaApi_ExecuteSqlStatement, aaApi_SelectProjectProperty, aaApi_GetProjectPropertyStringProperty), beside dmscli.c and api.c: the DMS server's
 * database is the data source's file "<root>/.dms.db" (SQLite), which answers the SQL that the callers give.
 *   - dms_projprop (o_projguid, o_classguid, o_propid, o_stringval): the projects' properties, as the data source's
 *     administrator fills them (README); made empty where the file has none;
 *   - dms_proj (o_projectno, o_projguid, o_projname, o_parentno): the data source's projects (its folders), made anew
 *     for each select from the folder tree.
 * GUIDs are written as .NET writes them ("D", lower case) and compared without regard to case. A project's GUID is
 * made as dmscli.c makes it (Data1 = id, Data4 = "DMSPROJ"). Strings are UTF-16. Only the functions that built code
 * calls.
 */
#include <dirent.h>
#include <sqlite3.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

#include "datasource.h"

typedef uint16_t WCHAR;
#define MAXP 4096
#define SQL_MAGIC 0x51534D44u   /* "DMSQ": a select's result made here */

int aaApi_SetLastError(int errorId, const WCHAR *message, const WCHAR *detail);

static const char *schema =
    "create table if not exists dms_projprop (o_projguid text collate nocase, o_classguid text collate nocase,"
    " o_propid integer, o_stringval text);"
    "create temp table dms_proj (o_projectno integer, o_projguid text collate nocase, o_projname text, o_parentno integer);";

static int fail(const char *message)
{
    WCHAR m[1024];
    utf8_to_utf16(message, m, 1024);
    aaApi_SetLastError(58062, m, m);   /* the SQL statement failed */
    return 0;
}

static void guid_text(const GUID *g, char *out, int size)
{
    snprintf(out, size, "%08x-%04x-%04x-%02x%02x-%02x%02x%02x%02x%02x%02x", g->d1, g->d2, g->d3, g->d4[0], g->d4[1],
             g->d4[2], g->d4[3], g->d4[4], g->d4[5], g->d4[6], g->d4[7]);
}

/* the projects below folder (depth first) into dms_proj */
static void add_projects(sqlite3 *db, sqlite3_stmt *insert, const char *folder, int parent)
{
    DIR *d = opendir(folder);
    struct dirent *e;
    if (!d) return;
    while ((e = readdir(d))) {
        char path[MAXP], pf[MAXP], text[40];
        struct stat st;
        props_t p;
        if (e->d_name[0] == '.') continue;
        snprintf(path, sizeof path, "%s/%s", folder, e->d_name);
        if (stat(path, &st) || !S_ISDIR(st.st_mode)) continue;
        snprintf(pf, sizeof pf, "%s/.project", path);
        props_read(pf, &p);
        int id = atoi(props_get(&p, "id"));
        if (id > 0) {
            GUID g;
            memset(&g, 0, sizeof g);
            g.d1 = (uint32_t)id;
            memcpy(g.d4, "DMSPROJ", 7);
            guid_text(&g, text, sizeof text);
            sqlite3_bind_int(insert, 1, id);
            sqlite3_bind_text(insert, 2, text, -1, SQLITE_TRANSIENT);
            sqlite3_bind_text(insert, 3, *props_get(&p, "name") ? props_get(&p, "name") : e->d_name, -1, SQLITE_TRANSIENT);
            sqlite3_bind_int(insert, 4, parent);
            sqlite3_step(insert);
            sqlite3_reset(insert);
        }
        add_projects(db, insert, path, id > 0 ? id : parent);
    }
    closedir(d);
}

/* the data source's database, with its tables */
static sqlite3 *open_db(void)
{
    const char *root = getenv("DMS_DATASOURCE");
    char path[MAXP];
    sqlite3 *db = NULL;
    sqlite3_stmt *insert;
    if (!root || !*root) { fail("No data source."); return NULL; }
    snprintf(path, sizeof path, "%s/.dms.db", root);
    if (sqlite3_open(path, &db) != SQLITE_OK || sqlite3_exec(db, schema, NULL, NULL, NULL) != SQLITE_OK) {
        fail(db ? sqlite3_errmsg(db) : "The data source's database cannot be opened.");
        sqlite3_close(db);
        return NULL;
    }
    sqlite3_prepare_v2(db, "insert into dms_proj values (?, ?, ?, ?)", -1, &insert, NULL);
    add_projects(db, insert, root, 0);
    sqlite3_finalize(insert);
    return db;
}

/* ---------- SQL selects ---------- */

typedef struct { uint32_t magic; int rows, cols; char **cells; char **names; int *types; WCHAR *text; } sql_buffer_t;

int sql_is_buffer(void *buffer) { return buffer && ((sql_buffer_t *)buffer)->magic == SQL_MAGIC; }
int sql_buffer_count(void *buffer) { return ((sql_buffer_t *)buffer)->rows; }

void sql_buffer_free(void *buffer)
{
    sql_buffer_t *b = buffer;
    for (int i = 0; i < b->rows * b->cols; ++i) free(b->cells[i]);
    for (int c = 0; c < b->cols; ++c) free(b->names[c]);
    free(b->cells);
    free(b->names);
    free(b->types);
    free(b->text);
    free(b);
}

/* runs the select; each cell kept as text (NULL stays NULL). NULL where the statement fails (the error is recorded) */
void *aaApi_SqlSelectDataBuffer(const WCHAR *statement, void *parameters)
{
    char sql[16384];
    sqlite3_stmt *stmt;
    (void)parameters;
    sqlite3 *db = open_db();
    if (!db) return NULL;
    utf16_to_utf8(statement, sql, sizeof sql);
    if (sqlite3_prepare_v2(db, sql, -1, &stmt, NULL) != SQLITE_OK) {
        fail(sqlite3_errmsg(db));
        sqlite3_close(db);
        return NULL;
    }
    sql_buffer_t *b = calloc(1, sizeof *b);
    b->magic = SQL_MAGIC;
    b->cols = sqlite3_column_count(stmt);
    b->names = calloc(b->cols ? b->cols : 1, sizeof(char *));
    b->types = calloc(b->cols ? b->cols : 1, sizeof(int));
    for (int c = 0; c < b->cols; ++c) b->names[c] = strdup(sqlite3_column_name(stmt, c));
    int rc;
    while ((rc = sqlite3_step(stmt)) == SQLITE_ROW) {
        b->cells = realloc(b->cells, sizeof(char *) * (b->rows + 1) * (b->cols ? b->cols : 1));
        for (int c = 0; c < b->cols; ++c) {
            const unsigned char *v = sqlite3_column_text(stmt, c);
            b->cells[b->rows * b->cols + c] = v ? strdup((const char *)v) : NULL;
            if (!b->types[c] && v) b->types[c] = sqlite3_column_type(stmt, c);
        }
        b->rows++;
    }
    if (rc != SQLITE_DONE) fail(sqlite3_errmsg(db));
    sqlite3_finalize(stmt);
    sqlite3_close(db);
    return b;
}

/* runs a statement that selects nothing (insert, update, delete, create) on the data source's database */
int aaApi_ExecuteSqlStatement(const WCHAR *statement)
{
    char sql[16384];
    sqlite3 *db = open_db();
    if (!db) return 0;
    utf16_to_utf8(statement, sql, sizeof sql);
    int ok = sqlite3_exec(db, sql, NULL, NULL, NULL) == SQLITE_OK;
    if (!ok) fail(sqlite3_errmsg(db));
    sqlite3_close(db);
    return ok;
}

int aaApi_SqlSelectDataBufGetColumnCount(void *buffer)
{
    return sql_is_buffer(buffer) ? ((sql_buffer_t *)buffer)->cols : -1;
}

static const WCHAR *text(sql_buffer_t *b, const char *value)
{
    size_t size = 2 * strlen(value) + 1;
    free(b->text);
    b->text = malloc(sizeof(WCHAR) * size);
    utf8_to_utf16(value, b->text, (int)size);
    return b->text;
}

/* a cell's text (the callers name the row, then the column); NULL for a NULL cell */
const WCHAR *aaApi_SqlSelectDataBufGetValue(void *buffer, int row, int column)
{
    sql_buffer_t *b = buffer;
    if (!sql_is_buffer(buffer) || row < 0 || row >= b->rows || column < 0 || column >= b->cols) return NULL;
    const char *v = b->cells[row * b->cols + column];
    return v ? text(b, v) : NULL;
}

/* a column's properties: 4 its name */
const WCHAR *aaApi_SqlSelectDataBufGetStringProperty(void *buffer, int propertyId, int column)
{
    sql_buffer_t *b = buffer;
    if (!sql_is_buffer(buffer) || column < 0 || column >= b->cols || propertyId != 4) return NULL;
    return text(b, b->names[column]);
}

/* a column's properties: 1 its C type, 2 its native type (integer 4, float 8, else wide text 12: SQLDataType), 3 its
   length (the longest value's) */
int aaApi_SqlSelectDataBufGetNumericProperty(void *buffer, int propertyId, int column)
{
    sql_buffer_t *b = buffer;
    int length = 0;
    if (!sql_is_buffer(buffer) || column < 0 || column >= b->cols) return 0;
    switch (propertyId) {
    case 1: case 2:
        return b->types[column] == SQLITE_INTEGER ? 4 : b->types[column] == SQLITE_FLOAT ? 8 : 12;
    case 3:
        for (int r = 0; r < b->rows; ++r)
            if (b->cells[r * b->cols + column] && (int)strlen(b->cells[r * b->cols + column]) > length) length = (int)strlen(b->cells[r * b->cols + column]);
        return length;
    }
    return 0;
}

/* ---------- project properties ---------- */

static struct { int n; char **values; } g_properties;

/* the values of a project's property (of its class propertyGuid; propertyId 0: any of the class): their count, -1 on
   failure */
int aaApi_SelectProjectProperty(const GUID *projectGuid, const GUID *propertyGuid, int propertyId)
{
    char project[40], property[40];
    sqlite3_stmt *stmt;
    for (int i = 0; i < g_properties.n; ++i) free(g_properties.values[i]);
    g_properties.n = 0;
    if (!projectGuid || !propertyGuid) return fail("A project property names its project and class."), -1;
    sqlite3 *db = open_db();
    if (!db) return -1;
    guid_text(projectGuid, project, sizeof project);
    guid_text(propertyGuid, property, sizeof property);
    sqlite3_prepare_v2(db, "select o_stringval from dms_projprop where o_projguid = ? and o_classguid = ? and (? = 0 or o_propid = ?)",
                       -1, &stmt, NULL);
    sqlite3_bind_text(stmt, 1, project, -1, SQLITE_TRANSIENT);
    sqlite3_bind_text(stmt, 2, property, -1, SQLITE_TRANSIENT);
    sqlite3_bind_int(stmt, 3, propertyId);
    sqlite3_bind_int(stmt, 4, propertyId);
    while (sqlite3_step(stmt) == SQLITE_ROW) {
        const unsigned char *v = sqlite3_column_text(stmt, 0);
        g_properties.values = realloc(g_properties.values, sizeof(char *) * (g_properties.n + 1));
        g_properties.values[g_properties.n++] = strdup(v ? (const char *)v : "");
    }
    sqlite3_finalize(stmt);
    sqlite3_close(db);
    return g_properties.n;
}

/* the value of the index-th selected property (as the API's other Get*Property functions: property, then index) */
const WCHAR *aaApi_GetProjectPropertyStringProperty(int propertyId, int index)
{
    static WCHAR value[MAXP];
    (void)propertyId;
    if (index < 0 || index >= g_properties.n) return NULL;
    utf8_to_utf16(g_properties.values[index], value, MAXP);
    return value;
}
