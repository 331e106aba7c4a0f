/* Stand-in for the Windows Installer's msi.dll: MsiLocateComponent only, which the bundle extensions call.
 * The components that the Windows Installer has registered are kept in a text file, named by the environment
 * variable MSI_COMPONENTS, one line "<component GUID> <key path>". A listed component whose key path exists is
 * installed locally (3), one whose path is gone is absent (2), any other is unknown (-1). */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>

#define INSTALLSTATE_UNKNOWN (-1)
#define INSTALLSTATE_MOREDATA (-3)
#define INSTALLSTATE_ABSENT 2
#define INSTALLSTATE_LOCAL 3

int MsiLocateComponent(const uint16_t *component, uint16_t *path, uint32_t *pathSize)
{
    char guid[64];
    size_t n = 0;
    while (component && component[n] && n < sizeof(guid) - 1) { guid[n] = (char)component[n]; n++; }
    guid[n] = 0;

    const char *list = getenv("MSI_COMPONENTS");
    FILE *file = list ? fopen(list, "r") : NULL;
    if (!file) return INSTALLSTATE_UNKNOWN;

    char line[4096];
    int state = INSTALLSTATE_UNKNOWN;
    while (fgets(line, sizeof(line), file)) {
        char *keyPath = strchr(line, ' ');
        if (!keyPath) continue;
        *keyPath++ = 0;
        keyPath[strcspn(keyPath, "\r\n")] = 0;
        if (strcasecmp(line, guid) != 0) continue;

        struct stat st;
        state = stat(keyPath, &st) == 0 ? INSTALLSTATE_LOCAL : INSTALLSTATE_ABSENT;
        size_t length = strlen(keyPath);
        if (path && pathSize) {
            if (*pathSize <= length) state = INSTALLSTATE_MOREDATA;
            else { for (size_t i = 0; i <= length; i++) path[i] = (uint8_t)keyPath[i]; }
        }
        if (pathSize) *pathSize = (uint32_t)length;
        break;
    }
    fclose(file);
    return state;
}
