/*
 * Stand-in for dmsgen, the DMS client's general library: frees what the API functions hand out and gives the
 * user interface culture (from $LANG, "en" where none is set). Only the functions that built code calls.
 */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

typedef int BOOL;
typedef uint16_t WCHAR;

BOOL aaApi_Free(void *buffer)
{
    free(buffer);
    return 1;
}

/* e.g. "de-DE" from LANG=de_DE.UTF-8; the caller frees it with aaApi_Free */
WCHAR *aaApi_GetWinDotNetUICultureCodeAlloc(void)
{
    const char *lang = getenv("LANG");
    char code[16] = "en";
    WCHAR *out;
    size_t n = 0;
    if (lang && lang[0] >= 'a' && lang[0] <= 'z' && lang[1] >= 'a' && lang[1] <= 'z') {
        for (; n < sizeof code - 1 && lang[n] && lang[n] != '.' && lang[n] != '@'; ++n)
            code[n] = lang[n] == '_' ? '-' : lang[n];
        code[n] = 0;
    }
    out = malloc(sizeof(WCHAR) * (strlen(code) + 1));
    for (n = 0; n <= strlen(code); ++n) out[n] = (WCHAR)code[n];
    return out;
}
