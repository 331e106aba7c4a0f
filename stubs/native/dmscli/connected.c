/*
 * Stand-in for dmscli's CONNECT project associations (added by H16, beside H7's files): a DMS project's association
 * with a CONNECT project, kept in the data source's file $DMS_DATASOURCE/.connected, one line a project:
 * "<project GUID> <CONNECT project GUID>", each GUID as 32 hex digits of its 16 bytes. Also the DMS client's culture
 * code ($DMS_CULTURE, default "en-US") and the rich project of a folder: in this data source every folder is a
 * project, so it is the folder itself (its GUID made as dmscli.c says: Data1 = id, Data4 = "DMSPROJ").
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

typedef struct { uint8_t bytes[16]; } guid_bytes_t;

int aaApi_SetLastError(int errorId, const uint16_t *message, const uint16_t *detail);

static void fail_text(int id, const char *text)
{
    uint16_t w[256];
    int n = 0;
    for (; text[n] && n < 255; ++n) w[n] = (uint8_t)text[n];
    w[n] = 0;
    aaApi_SetLastError(id, w, w);
}

static int store_path(char *out, size_t size)
{
    const char *root = getenv("DMS_DATASOURCE");
    if (!root || !*root) { fail_text(50001, "No datasource is active."); return 0; }
    snprintf(out, size, "%s/.connected", root);
    return 1;
}

static void to_hex(const void *guid, char *out)
{
    const uint8_t *b = (const uint8_t *)guid;
    for (int i = 0; i < 16; ++i) sprintf(out + 2 * i, "%02x", b[i]);
    out[32] = 0;
}

/* the store's lines except the project's; its CONNECT project in *connected (when found and asked) */
typedef struct { int n; char (*lines)[80]; } lines_t;

static int read_store(const char *path, const char *project, lines_t *rest, char *connected)
{
    int found = 0;
    char line[256];
    FILE *f = fopen(path, "r");
    rest->n = 0;
    rest->lines = NULL;
    if (!f) return 0;
    while (fgets(line, sizeof line, f)) {
        char key[64], value[64];
        if (sscanf(line, "%63s %63s", key, value) != 2) continue;
        if (strcmp(key, project) == 0) {
            found = 1;
            if (connected) strcpy(connected, value);
            continue;
        }
        rest->lines = realloc(rest->lines, (rest->n + 1) * sizeof *rest->lines);
        snprintf(rest->lines[rest->n++], 80, "%s %s", key, value);
    }
    fclose(f);
    return found;
}

static int write_store(const char *path, lines_t *rest, const char *project, const char *connected)
{
    FILE *f = fopen(path, "w");
    if (!f) { free(rest->lines); fail_text(50002, "The association could not be stored."); return 0; }
    for (int i = 0; i < rest->n; ++i) fprintf(f, "%s\n", rest->lines[i]);
    if (connected) fprintf(f, "%s %s\n", project, connected);
    fclose(f);
    free(rest->lines);
    return 1;
}

int aaApi_GetConnectedProjectAssociationByGUID(const void *projectGuid, void *connectedProjectGuid)
{
    char path[4096], project[33], connected[64];
    lines_t rest;
    if (!projectGuid || !connectedProjectGuid || !store_path(path, sizeof path)) return 0;
    to_hex(projectGuid, project);
    int found = read_store(path, project, &rest, connected);
    free(rest.lines);
    if (!found || strlen(connected) != 32) { fail_text(50003, "The project has no CONNECT project association."); return 0; }
    uint8_t *out = (uint8_t *)connectedProjectGuid;
    for (int i = 0; i < 16; ++i) { unsigned v; sscanf(connected + 2 * i, "%2x", &v); out[i] = (uint8_t)v; }
    return 1;
}

int aaApi_SetConnectedProjectAssociationByGUID(const void *projectGuid, const void *connectedProjectGuid)
{
    char path[4096], project[33], connected[33];
    lines_t rest;
    if (!projectGuid || !connectedProjectGuid || !store_path(path, sizeof path)) return 0;
    to_hex(projectGuid, project);
    to_hex(connectedProjectGuid, connected);
    read_store(path, project, &rest, NULL);
    return write_store(path, &rest, project, connected);
}

int aaApi_DeleteConnectedProjectAssociationByGUID(const void *projectGuid)
{
    char path[4096], project[33];
    lines_t rest;
    if (!projectGuid || !store_path(path, sizeof path)) return 0;
    to_hex(projectGuid, project);
    if (!read_store(path, project, &rest, NULL)) {
        free(rest.lines);
        fail_text(50003, "The project has no CONNECT project association.");
        return 0;
    }
    return write_store(path, &rest, project, NULL);
}

void *aaApi_GUIDSelectProjectDataBuffer(const void *projectGuid);

void *aaApi_SelectRichProjectOfFolder(int folderId)
{
    struct { uint32_t d1; uint16_t d2, d3; uint8_t d4[8]; } guid;
    memset(&guid, 0, sizeof guid);
    guid.d1 = (uint32_t)folderId;
    memcpy(guid.d4, "DMSPROJ", 7);
    return aaApi_GUIDSelectProjectDataBuffer(&guid);
}

const uint16_t *aaApi_GetWinCultureCode(void)
{
    static uint16_t code[32];
    const char *culture = getenv("DMS_CULTURE");
    if (!culture || !*culture) culture = "en-US";
    int n = 0;
    for (; culture[n] && n < 31; ++n) code[n] = (uint8_t)culture[n];
    code[n] = 0;
    return code;
}
