/*
 * More of the DMS client's API over the folder-tree data source, for the landmark data export and import (052): the
 * current session (the data source has one, 1, while its root exists; aaApi_GetCurrentSession2 is in dmscli.c) and
 * whether the user signed in ($DMS_USER, default "user") administers it: named on a line of "<root>/.administrators";
 * pushing a document's local copy to the server (checked in where it was out to the user; the copy deleted where asked);
 * a new folder (aaApi_CreateProject).
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include "datasource.h"

int aaApi_SetLastError(int errorId, const uint16_t *message, const uint16_t *detail);

static void fail(int id, const char *text)
{
    uint16_t w[128];
    utf8_to_utf16(text, w, 128);
    aaApi_SetLastError(id, w, w);
}

int aaApi_SetCurrentSession2(int64_t session)
{
    struct stat st;
    const char *root = getenv("DMS_DATASOURCE");
    if (session != 1 || !root || stat(root, &st) != 0 || !S_ISDIR(st.st_mode)) {
        fail(50005, "The session is not open.");
        return 0;
    }
    return 1;
}

int aaApi_IsCurrentUserAdmin(void)
{
    char path[4096], line[256];
    const char *root = getenv("DMS_DATASOURCE"), *user = getenv("DMS_USER");
    if (!user || !*user) user = "user";
    if (!root || !*root) return 0;
    snprintf(path, sizeof path, "%s/.administrators", root);
    FILE *f = fopen(path, "r");
    if (!f) return 0;
    int admin = 0;
    while (!admin && fgets(line, sizeof line, f)) {
        line[strcspn(line, "\r\n")] = 0;
        admin = strcmp(line, user) == 0;
    }
    fclose(f);
    return admin;
}

int aaApi_GUIDGetDocumentFileName(const void *documentGuid, uint16_t *fileName, int bufferSize);
int aaApi_GUIDChangeDocumentFile(const void *documentGuid, const uint16_t *newFile);
int aaApi_GUIDCheckInDocument(const void *documentGuid);

#define AADMS_DOCPUSH_DELETE_FILES 0x0004

/* sends the user's local copy of the document to the server (a document checked out to the user is checked in with
   it: the local work ends), and deletes the copy where asked */
int aaApi_GUIDPushDocumentToServer(uint32_t flags, const void *documentGuid, const uint16_t *comment)
{
    uint16_t local[4096];
    char path[4096];
    struct stat st;
    (void)comment;
    if (!aaApi_GUIDGetDocumentFileName(documentGuid, local, 4096)) return 0;
    utf16_to_utf8(local, path, sizeof path);
    if (stat(path, &st) != 0) {
        fail(50006, "The document has no local copy to push.");
        return 0;
    }
    if (!aaApi_GUIDCheckInDocument(documentGuid) && !aaApi_GUIDChangeDocumentFile(documentGuid, local)) return 0;
    if ((flags & AADMS_DOCPUSH_DELETE_FILES) && remove(path) != 0) {
        fail(50007, "The local copy could not be deleted.");
        return 0;
    }
    return 1;
}

int aaApi_CreateSubProject(int parentId, const uint16_t *name);

/* a new folder (project) under the parent (deliverables.c makes it; storage, manager, type, workflow, workspace and
   access settings are not kept by the data source); *projectId gets its id */
int aaApi_CreateProject(int *projectId, int parentId, int storageId, int managerId, int type, int workflowId,
                        int workspaceProfileId, int accessFromProject, const uint16_t *name, const uint16_t *description)
{
    (void)storageId; (void)managerId; (void)type; (void)workflowId; (void)workspaceProfileId; (void)accessFromProject;
    (void)description;
    int id = aaApi_CreateSubProject(parentId, name);
    if (projectId) *projectId = id;
    if (!id) fail(50008, "The folder could not be made.");
    return id != 0;
}
