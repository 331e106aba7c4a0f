/*
 * What the native stand-ins over the folder-tree data source share (compiled into dmscli, dmssrv and idodmacl by
 * stubs/native/CMakeLists.txt; not a library of its own): UTF-16/UTF-8 conversion, the key=value property files of
 * the data source (".project", ".docs/<file>.props"), copying a file (making the folders on the way).
 */
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <sys/stat.h>

#include "datasource.h"

typedef uint16_t WCHAR;
#define TRUE 1
#define FALSE 0
#define MAXP 4096

/* ---------- strings ---------- */

int utf16_to_utf8(const WCHAR *in, char *out, int size)
{
    int n = 0;
    if (!in) { out[0] = 0; return 0; }
    for (; *in && n < size - 4; ++in) {
        uint32_t c = *in;
        if (c >= 0xD800 && c < 0xDC00 && in[1] >= 0xDC00 && in[1] < 0xE000) { c = 0x10000 + ((c - 0xD800) << 10) + (in[1] - 0xDC00); ++in; }
        if (c < 0x80) out[n++] = (char)c;
        else if (c < 0x800) { out[n++] = (char)(0xC0 | (c >> 6)); out[n++] = (char)(0x80 | (c & 0x3F)); }
        else if (c < 0x10000) { out[n++] = (char)(0xE0 | (c >> 12)); out[n++] = (char)(0x80 | ((c >> 6) & 0x3F)); out[n++] = (char)(0x80 | (c & 0x3F)); }
        else { out[n++] = (char)(0xF0 | (c >> 18)); out[n++] = (char)(0x80 | ((c >> 12) & 0x3F)); out[n++] = (char)(0x80 | ((c >> 6) & 0x3F)); out[n++] = (char)(0x80 | (c & 0x3F)); }
    }
    out[n] = 0;
    return n;
}

/* converts to UTF-16 into out (size in WCHARs); returns the length, or -1 where it does not fit */
int utf8_to_utf16(const char *in, WCHAR *out, int size)
{
    const unsigned char *s = (const unsigned char *)in;
    int n = 0;
    while (*s) {
        uint32_t c = *s++;
        if (c >= 0xF0) { c = ((c & 0x07) << 18) | ((s[0] & 0x3F) << 12) | ((s[1] & 0x3F) << 6) | (s[2] & 0x3F); s += 3; }
        else if (c >= 0xE0) { c = ((c & 0x0F) << 12) | ((s[0] & 0x3F) << 6) | (s[1] & 0x3F); s += 2; }
        else if (c >= 0xC0) { c = ((c & 0x1F) << 6) | (s[0] & 0x3F); s += 1; }
        if (n + (c >= 0x10000 ? 2 : 1) >= size) return -1;
        if (c >= 0x10000) { c -= 0x10000; out[n++] = (WCHAR)(0xD800 + (c >> 10)); out[n++] = (WCHAR)(0xDC00 + (c & 0x3FF)); }
        else out[n++] = (WCHAR)c;
    }
    out[n] = 0;
    return n;
}

/* ---------- key=value files ---------- */

void props_read(const char *path, props_t *p)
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

const char *props_get(const props_t *p, const char *key)
{
    for (int i = 0; i < p->n; ++i)
        if (!strcmp(p->key[i], key)) return p->val[i];
    return "";
}

void props_set(props_t *p, const char *key, const char *val)
{
    int i = 0;
    while (i < p->n && strcmp(p->key[i], key)) ++i;
    if (i == p->n) { if (p->n == 64) return; snprintf(p->key[p->n++], sizeof p->key[0], "%s", key); }
    snprintf(p->val[i], sizeof p->val[0], "%s", val);
}

int props_write(const char *path, const props_t *p)
{
    FILE *f = fopen(path, "w");
    if (!f) return FALSE;
    for (int i = 0; i < p->n; ++i) fprintf(f, "%s=%s\n", p->key[i], p->val[i]);
    return fclose(f) == 0;
}

/* ---------- files ---------- */

static void make_dirs(const char *file)
{
    char dir[MAXP];
    snprintf(dir, sizeof dir, "%s", file);
    for (char *p = dir + 1; *p; ++p)
        if (*p == '/') { *p = 0; mkdir(dir, 0777); *p = '/'; }
}

int copy_file(const char *from, const char *to)
{
    char buf[65536];
    size_t n;
    FILE *in = fopen(from, "rb"), *out;
    if (!in) return FALSE;
    make_dirs(to);
    out = fopen(to, "wb");
    if (!out) { fclose(in); return FALSE; }
    while ((n = fread(buf, 1, sizeof buf, in)) > 0) fwrite(buf, 1, n, out);
    fclose(in);
    return fclose(out) == 0;
}
