/*
 * Stand-in for idodmacl, the DMS client's ODMA client library (added by H17 for the CAD plug-in, 111/029): the
 * client's session settings. DMS integration is on and a user signed in while a data source is set
 * ($DMS_DATASOURCE); the UI culture, the user's locale and the client's common application-data folder come from
 * $ODMA_CULTURE (default en-US), $ODMA_LOCALE (default en) and $ODMA_APPDATA (default $HOME); the client's
 * install folder from $ODMA_INSTALLDIR (default the current folder).
 */
#include <stdint.h>
#include <stdlib.h>

typedef uint16_t WCHAR;

static const WCHAR *to_wide(const char *s, WCHAR *buffer, size_t size)
{
    size_t i = 0;
    for (; s && s[i] && i + 1 < size; ++i)
        buffer[i] = (unsigned char)s[i];
    buffer[i] = 0;
    return buffer;
}

static const char *setting(const char *name, const char *fallback)
{
    const char *value = getenv(name);
    return value && *value ? value : fallback;
}

const WCHAR *odmaClient_GetWinCultureCodeW(void)
{
    static WCHAR buffer[64];
    return to_wide(setting("ODMA_CULTURE", "en-US"), buffer, 64);
}

const WCHAR *odmaClient_GetLocaleW(void)
{
    static WCHAR buffer[64];
    return to_wide(setting("ODMA_LOCALE", "en"), buffer, 64);
}

const WCHAR *odmaClient_GetAppDataFolderW(void)
{
    static WCHAR buffer[1024];
    return to_wide(setting("ODMA_APPDATA", setting("HOME", "/tmp")), buffer, 1024);
}

int odmaClient_GetDmsEnabled(void)
{
    return getenv("DMS_DATASOURCE") != NULL;
}

int odmaClient_isLoggedIn(void)
{
    return getenv("DMS_DATASOURCE") != NULL;
}

/* ErrorCodes: ODMACL_Success 0. The caller's buffer holds 255 characters. */
int odmaClient_getInstallPathW(WCHAR *path)
{
    to_wide(setting("ODMA_INSTALLDIR", "."), path, 255);
    return 0;
}
