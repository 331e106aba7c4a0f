/*
 * What the native stand-ins over the folder-tree data source share (shared/datasource.c): UTF-16/UTF-8 conversion,
 * the key=value property files of the data source, copying a file (making the folders on the way).
 */
#ifndef SHARED_DATASOURCE_H
#define SHARED_DATASOURCE_H

#include <stdint.h>

typedef struct { int n; char key[64][128]; char val[64][1024]; } props_t;

int utf16_to_utf8(const uint16_t *in, char *out, int size);
/* converts to UTF-16 into out (size in WCHARs); returns the length, or -1 where it does not fit */
int utf8_to_utf16(const char *in, uint16_t *out, int size);
/* reads a key=value file (a missing file: no keys); a missing key's value is "" */
void props_read(const char *path, props_t *p);
const char *props_get(const props_t *p, const char *key);
void props_set(props_t *p, const char *key, const char *val);
int props_write(const char *path, const props_t *p);
int copy_file(const char *from, const char *to);

#endif
