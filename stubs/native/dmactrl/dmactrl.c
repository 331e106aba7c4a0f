/*
 * Stand-in for dmactrl, the DMS client's control library: its file dialog (aaApi_FileDlg) over the folder-tree data
 * source. No window is shown: the dialog answers as a user who accepts the name that the caller proposes in the
 * buffer; a relative name lies in the data source's root ($DMS_DATASOURCE), the default extension is added to a
 * name without one. OK (1) with the full path in the buffer where an opened file exists or a saved file's folder
 * does; Cancel (2), buffer unchanged, otherwise. Only the functions that built code calls.
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

#define IDOK 1
#define IDCANCEL 2

static void narrow(const uint16_t *w, char *out, size_t size)
{
    size_t n = 0;
    for (; w && w[n] && n + 1 < size; ++n) out[n] = w[n] < 0x80 ? (char)w[n] : '_';
    out[n] = 0;
}

int aaApi_FileDlg(void *parent, int open, const uint16_t *title, const uint16_t *defExt, uint16_t *fileName,
                  short bufferSize, short flags, const uint16_t *filter)
{
    char name[4096], ext[64], path[8192], folder[8192];
    struct stat st;
    (void)parent; (void)title; (void)flags; (void)filter;
    if (!fileName || bufferSize <= 0) return IDCANCEL;
    narrow(fileName, name, sizeof name);
    narrow(defExt, ext, sizeof ext);
    for (char *c = name; *c; ++c) if (*c == '\\') *c = '/';
    if (!*name) return IDCANCEL;

    const char *root = getenv("DMS_DATASOURCE");
    if (name[0] == '/' || !root || !*root) snprintf(path, sizeof path, "%s", name);
    else snprintf(path, sizeof path, "%s/%s", root, name);
    const char *base = strrchr(path, '/');
    if (*ext && !strchr(base ? base : path, '.')) {
        size_t n = strlen(path);
        snprintf(path + n, sizeof path - n, ".%s", ext);
    }

    if (open) {
        if (stat(path, &st) != 0 || !S_ISREG(st.st_mode)) return IDCANCEL;
    } else {
        snprintf(folder, sizeof folder, "%s", path);
        char *slash = strrchr(folder, '/');
        if (slash) *slash = 0;
        if (slash && *folder && (stat(folder, &st) != 0 || !S_ISDIR(st.st_mode))) return IDCANCEL;
    }
    if (strlen(path) + 1 > (size_t)bufferSize) return IDCANCEL;
    size_t n = 0;
    for (; path[n]; ++n) fileName[n] = (uint8_t)path[n];
    fileName[n] = 0;
    return IDOK;
}
