/*
 * Stand-in for idodmacl, the DMS client's ODMA client library: odmaClient_writeLogMessageW, the client's log, which
 * the Office add-in (045) writes its traces to. Messages (UTF-16) go, with their severity, to the file that
 * $ODMA_LOG_FILE names; without it they are dropped.
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>

typedef uint16_t WCHAR;

static void put_utf8(FILE *f, const WCHAR *s)
{
    for (; s && *s; ++s) {
        uint32_t c = *s;
        if (c >= 0xD800 && c < 0xDC00 && s[1] >= 0xDC00 && s[1] < 0xE000) {
            c = 0x10000 + ((c - 0xD800) << 10) + (s[1] - 0xDC00);
            ++s;
        }
        if (c < 0x80) fputc((int)c, f);
        else if (c < 0x800) { fputc(0xC0 | (c >> 6), f); fputc(0x80 | (c & 0x3F), f); }
        else if (c < 0x10000) { fputc(0xE0 | (c >> 12), f); fputc(0x80 | ((c >> 6) & 0x3F), f); fputc(0x80 | (c & 0x3F), f); }
        else { fputc(0xF0 | (c >> 18), f); fputc(0x80 | ((c >> 12) & 0x3F), f); fputc(0x80 | ((c >> 6) & 0x3F), f); fputc(0x80 | (c & 0x3F), f); }
    }
}

unsigned int odmaClient_writeLogMessageW(int severity, const WCHAR *message)
{
    const char *path = getenv("ODMA_LOG_FILE");
    FILE *f;
    if (!path || !*path)
        return 0;
    f = fopen(path, "a");
    if (!f)
        return 1;
    fprintf(f, "%d ", severity);
    put_utf8(f, message);
    fputc('\n', f);
    fclose(f);
    return 0;
}
