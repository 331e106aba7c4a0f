/*
 * What the files of this stand-in share: from ../shared/datasource.c UTF-16/UTF-8 conversion, the key=value property
 * files of the folder-tree data source, copying a file (making the folders on the way); from dmscli.c GUIDs and
 * monikers.
 */
#ifndef DMSCLI_DATASOURCE_H
#define DMSCLI_DATASOURCE_H

#include <stdint.h>

#include "../shared/datasource.h"

typedef struct { uint32_t d1; uint16_t d2, d3; uint8_t d4[8]; } GUID;

/* a moniker: a project (folder) or a document (folder and file name) of the data source */
typedef struct { int is_project; GUID guid; char folder[4096]; char file[4096]; } moniker_t;

/* the moniker a handle stands for: a parsed moniker's number (aaApi_StringsToMonikers) or a moniker's address */
const moniker_t *moniker_resolve(intptr_t handle);

#endif
