/*
 * What the files of this stand-in share from dmscli.c: UTF-16/UTF-8 conversion, the key=value property files of the
 * folder-tree data source, copying a file (making the folders on the way), GUIDs and monikers.
 */
#ifndef DMSCLI_DATASOURCE_H
#define DMSCLI_DATASOURCE_H

#include <stdint.h>

typedef struct { int n; char key[64][128]; char val[64][1024]; } props_t;
typedef struct { uint32_t d1; uint16_t d2, d3; uint8_t d4[8]; } GUID;

/* a moniker: a project (folder) or a document (folder and file name) of the data source */
typedef struct { int is_project; GUID guid; char folder[4096]; char file[4096]; } moniker_t;

int utf16_to_utf8(const uint16_t *in, char *out, int size);
int utf8_to_utf16(const char *in, uint16_t *out, int size);
void props_read(const char *path, props_t *p);
const char *props_get(const props_t *p, const char *key);
void props_set(props_t *p, const char *key, const char *val);
int props_write(const char *path, const props_t *p);
int copy_file(const char *from, const char *to);
/* the moniker a handle stands for: a parsed moniker's number (aaApi_StringsToMonikers) or a moniker's address */
const moniker_t *moniker_resolve(intptr_t handle);

#endif
