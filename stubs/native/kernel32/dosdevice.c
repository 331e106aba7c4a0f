/* Stand-in for the two Windows DOS-device calls that DS (the Revit add-in's document storage) makes to map its
 * working directory to a drive: a DOS device is a symbolic link at the device's name (the mapping "letter" the data
 * source names, a path here) pointing at the target folder. Strings are UTF-16, as the callers marshal them. */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>
#include <errno.h>
#include <sys/stat.h>

#define DDD_REMOVE_DEFINITION 2

static char *to_utf8(const uint16_t *s)
{
    size_t n = 0, i, o = 0;
    char *out;
    if (!s) return NULL;
    while (s[n]) n++;
    out = malloc(n * 3 + 1);
    for (i = 0; i < n; i++) {
        uint16_t c = s[i];
        if (c == '\\') c = '/';
        if (c < 0x80) out[o++] = (char)c;
        else if (c < 0x800) { out[o++] = 0xC0 | (c >> 6); out[o++] = 0x80 | (c & 0x3F); }
        else { out[o++] = 0xE0 | (c >> 12); out[o++] = 0x80 | ((c >> 6) & 0x3F); out[o++] = 0x80 | (c & 0x3F); }
    }
    out[o] = 0;
    while (o > 1 && out[o - 1] == '/') out[--o] = 0;
    return out;
}

int DefineDosDeviceW(uint32_t flags, const uint16_t *device, const uint16_t *target)
{
    char *dev = to_utf8(device), *tgt = to_utf8(target);
    struct stat st;
    int ok = 0;
    if (dev) {
        if (lstat(dev, &st) == 0 && S_ISLNK(st.st_mode))
            unlink(dev);
        if (flags & DDD_REMOVE_DEFINITION)
            ok = 1;
        else if (tgt)
            ok = symlink(tgt, dev) == 0;
    }
    free(dev);
    free(tgt);
    return ok;
}

uint32_t QueryDosDeviceW(const uint16_t *device, uint16_t *buffer, uint32_t size)
{
    char *dev = to_utf8(device);
    char target[4096];
    ssize_t n = dev ? readlink(dev, target, sizeof target - 1) : -1;
    uint32_t i, len;
    free(dev);
    if (n < 0 || buffer == NULL) return 0;
    target[n] = 0;
    /* "\??\" then the target with backslashes, as Windows answers */
    len = 4 + (uint32_t)n;
    if (len + 2 > size) return 0;
    buffer[0] = '\\'; buffer[1] = '?'; buffer[2] = '?'; buffer[3] = '\\';
    for (i = 0; i < (uint32_t)n; i++) buffer[4 + i] = target[i] == '/' ? '\\' : (unsigned char)target[i];
    buffer[len] = 0;
    buffer[len + 1] = 0;
    return len + 2;
}

int DefineDosDevice(uint32_t flags, const uint16_t *device, const uint16_t *target) { return DefineDosDeviceW(flags, device, target); }
uint32_t QueryDosDevice(const uint16_t *device, uint16_t *buffer, uint32_t size) { return QueryDosDeviceW(device, buffer, size); }
