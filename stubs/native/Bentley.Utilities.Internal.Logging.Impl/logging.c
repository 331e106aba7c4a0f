/* Stand-in for the DMS client's native logging library (Bentley.Utilities.Internal.Logging.Impl), called by
 * Bentley.ProjectWise.Logging.Managed (097) through its Module1 DllImports. It keeps a cache of named loggers
 * and hands their messages to the active back-end provider: the null provider, the console (stderr), a simple
 * file (path from the environment variable PW_LOG_FILE, default ./pwise.log), or a managed provider whose
 * LogProviderProxy the managed side builds. Strings are UTF-16 (the managed char*). Only the functions that
 * the managed code calls are here. */
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

typedef uint16_t wchar16;

enum { LOG_FATAL = 0, LOG_ERROR = -1, LOG_WARNING = -2, LOG_INFO = -3, LOG_DEBUG = -4, LOG_TRACE = -5 };
enum { NULL_PROVIDER = 0, CONSOLE_PROVIDER = 1, SIMPLEFILE_PROVIDER = 2, LOG4CXX_PROVIDER = 3,
       MANAGED_PROVIDER = 4, NO_PROVIDER = -1 };
enum { LOG_SUCCESS = 0, LOG_NOT_FOUND = 1, LOG_INVALID_ARG = -1, LOG_EINVAL = 22, LOG_UNAVAILABLE = -13 };

typedef struct ILogProvider ILogProvider;
typedef void ILogProviderContext;

/* The managed provider's proxy: Module1's thunks take the proxy first and read its handle at offset 4. */
typedef struct ILogProviderVtbl {
    int (*Initialize)(ILogProvider *);
    int (*Uninitialize)(ILogProvider *);
    int (*CreateLogger)(ILogProvider *, const wchar16 *nameSpace, ILogProviderContext **ppContext);
    int (*DestroyLogger)(ILogProvider *, ILogProviderContext *);
    void (*LogMessage)(ILogProvider *, ILogProviderContext *, int severity, const wchar16 *msg);
    int (*SetOption)(ILogProvider *, const wchar16 *name, const wchar16 *value);
    int (*SetSeverity)(ILogProvider *, const wchar16 *nameSpace, int severity);
    uint8_t (*IsSeverityEnabled)(ILogProvider *, ILogProviderContext *, int severity);
} ILogProviderVtbl;

struct ILogProvider {
    int32_t reserved;
    int32_t handle;
    const ILogProviderVtbl *vtbl;
};

typedef struct ILogger ILogger;
typedef struct ILoggerVtbl {
    uint8_t (*IsSeverityEnabled)(ILogger *, int severity);
    void (*Message)(ILogger *, int severity, const wchar16 *msg);
} ILoggerVtbl;

struct ILogger {
    const ILoggerVtbl *vtbl;
    wchar16 *name;
    ILogProviderContext *context;
    int hasContext;
    ILogger *next;
};

static pthread_mutex_t g_lock;
static pthread_once_t g_once = PTHREAD_ONCE_INIT;
static int g_type = NO_PROVIDER;
static ILogProvider *g_provider;
static FILE *g_file;
static uint32_t g_maxMessage = 1024;
static ILogger *g_loggers;

static void init_lock(void)
{
    pthread_mutexattr_t attr;
    pthread_mutexattr_init(&attr);
    pthread_mutexattr_settype(&attr, PTHREAD_MUTEX_RECURSIVE); /* a managed provider may log while logging */
    pthread_mutex_init(&g_lock, &attr);
}

static void lock(void) { pthread_once(&g_once, init_lock); pthread_mutex_lock(&g_lock); }
static void unlock(void) { pthread_mutex_unlock(&g_lock); }

static size_t wlen(const wchar16 *s) { size_t n = 0; while (s[n]) n++; return n; }

static int wequal(const wchar16 *a, const wchar16 *b)
{
    while (*a && *a == *b) { a++; b++; }
    return *a == *b;
}

static wchar16 *wdup(const wchar16 *s, size_t n)
{
    wchar16 *d = malloc((n + 1) * sizeof(wchar16));
    if (d) { memcpy(d, s, n * sizeof(wchar16)); d[n] = 0; }
    return d;
}

/* Writes at most max UTF-16 units of s to f as UTF-8. */
static void put_utf8(FILE *f, const wchar16 *s, size_t max)
{
    for (size_t i = 0; s[i] && i < max; i++) {
        uint32_t c = s[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < max && s[i + 1] >= 0xDC00 && s[i + 1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (s[++i] - 0xDC00);
        if (c < 0x80) fputc((int)c, f);
        else if (c < 0x800) { fputc(0xC0 | (c >> 6), f); fputc(0x80 | (c & 0x3F), f); }
        else if (c < 0x10000) { fputc(0xE0 | (c >> 12), f); fputc(0x80 | ((c >> 6) & 0x3F), f); fputc(0x80 | (c & 0x3F), f); }
        else { fputc(0xF0 | (c >> 18), f); fputc(0x80 | ((c >> 12) & 0x3F), f); fputc(0x80 | ((c >> 6) & 0x3F), f); fputc(0x80 | (c & 0x3F), f); }
    }
}

static const char *severity_name(int severity)
{
    switch (severity) {
    case LOG_FATAL: return "FATAL";
    case LOG_ERROR: return "ERROR";
    case LOG_WARNING: return "WARNING";
    case LOG_INFO: return "INFO";
    case LOG_DEBUG: return "DEBUG";
    default: return "TRACE";
    }
}

/* The managed provider's context for a logger, created on the logger's first use under that provider. */
static int ensure_context(ILogger *logger)
{
    if (!logger->hasContext) {
        ILogProviderContext *context = NULL;
        if (g_provider->vtbl->CreateLogger(g_provider, logger->name, &context) != 0)
            return 0;
        logger->context = context;
        logger->hasContext = 1;
    }
    return 1;
}

static void drop_context(ILogger *logger)
{
    if (logger->hasContext && g_type == MANAGED_PROVIDER)
        g_provider->vtbl->DestroyLogger(g_provider, logger->context);
    logger->hasContext = 0;
    logger->context = NULL;
}

static uint8_t logger_is_severity_enabled(ILogger *logger, int severity)
{
    uint8_t enabled = 0;
    lock();
    if (g_type == MANAGED_PROVIDER)
        enabled = ensure_context(logger) && g_provider->vtbl->IsSeverityEnabled(g_provider, logger->context, severity);
    else if (g_type == CONSOLE_PROVIDER || g_type == SIMPLEFILE_PROVIDER)
        enabled = severity >= LOG_TRACE;
    unlock();
    return enabled;
}

static void logger_message(ILogger *logger, int severity, const wchar16 *msg)
{
    if (!msg)
        return;
    lock();
    size_t n = wlen(msg);
    if (n > g_maxMessage)
        n = g_maxMessage;
    if (g_type == MANAGED_PROVIDER) {
        wchar16 *cut = wdup(msg, n);
        if (cut && ensure_context(logger))
            g_provider->vtbl->LogMessage(g_provider, logger->context, severity, cut);
        free(cut);
    } else if (g_type == CONSOLE_PROVIDER || (g_type == SIMPLEFILE_PROVIDER && g_file)) {
        FILE *f = g_type == CONSOLE_PROVIDER ? stderr : g_file;
        char stamp[32];
        time_t now = time(NULL);
        strftime(stamp, sizeof stamp, "%Y-%m-%d %H:%M:%S", localtime(&now));
        fprintf(f, "%s %s ", stamp, severity_name(severity));
        put_utf8(f, logger->name, (size_t)-1);
        fputs(": ", f);
        put_utf8(f, msg, n);
        fputc('\n', f);
        fflush(f);
    }
    unlock();
}

static const ILoggerVtbl g_loggerVtbl = { logger_is_severity_enabled, logger_message };

static void deactivate(void)
{
    for (ILogger *l = g_loggers; l; l = l->next)
        drop_context(l);
    if (g_type == MANAGED_PROVIDER)
        g_provider->vtbl->Uninitialize(g_provider);
    if (g_file)
        fclose(g_file);
    g_file = NULL;
    g_provider = NULL;
    g_type = NO_PROVIDER;
}

static void free_logger(ILogger *logger)
{
    for (ILogger **p = &g_loggers; *p; p = &(*p)->next)
        if (*p == logger) { *p = logger->next; break; }
    drop_context(logger);
    free(logger->name);
    free(logger);
}

static ILogger *find_logger(ILogger *logger)
{
    for (ILogger *l = g_loggers; l; l = l->next)
        if (l == logger)
            return l;
    return NULL;
}

/* The cached logger of that name, made on first request. */
ILogger *GetLogger(const wchar16 *name)
{
    if (!name)
        return NULL;
    lock();
    ILogger *logger = g_loggers;
    while (logger && !wequal(logger->name, name))
        logger = logger->next;
    if (!logger && (logger = calloc(1, sizeof *logger))) {
        logger->vtbl = &g_loggerVtbl;
        if (!(logger->name = wdup(name, wlen(name)))) {
            free(logger);
            logger = NULL;
        } else {
            logger->next = g_loggers;
            g_loggers = logger;
        }
    }
    unlock();
    return logger;
}

/* LoggingManager.ReleaseLogger: the caller is done with the logger; it stays cached for the next request. */
int ReleaseLogger(ILogger *logger)
{
    if (!logger)
        return LOG_INVALID_ARG;
    lock();
    int rc = LOG_NOT_FOUND;
    if (find_logger(logger))
        rc = LOG_SUCCESS;
    unlock();
    return rc;
}

/* LoggingManager.DestroyUncachedLogger: removes the logger from the cache; the next request makes a new one. */
int DestroyUncachedLogger(ILogger *logger)
{
    if (!logger)
        return LOG_INVALID_ARG;
    lock();
    int rc = LOG_NOT_FOUND;
    if (find_logger(logger)) {
        free_logger(logger);
        rc = LOG_SUCCESS;
    }
    unlock();
    return rc;
}

/* LoggingConfig.ActivateProvider(LogProviderBase): makes the managed provider the active back end. */
int ActivateCustomProvider(ILogProvider *provider)
{
    if (!provider || !provider->vtbl)
        return LOG_EINVAL;
    lock();
    deactivate();
    int rc = provider->vtbl->Initialize(provider);
    if (rc == 0) {
        g_provider = provider;
        g_type = MANAGED_PROVIDER;
    }
    unlock();
    return rc;
}

/* LoggingConfig.ActivateProvider(type, flags): makes a built-in provider the active back end. */
int ActivateProvider(int type, uint32_t flags)
{
    (void)flags;
    if (type != NULL_PROVIDER && type != CONSOLE_PROVIDER && type != SIMPLEFILE_PROVIDER)
        return type == LOG4CXX_PROVIDER ? LOG_UNAVAILABLE : LOG_EINVAL;
    lock();
    deactivate();
    int rc = LOG_SUCCESS;
    if (type == SIMPLEFILE_PROVIDER) {
        const char *path = getenv("PW_LOG_FILE");
        g_file = fopen(path && *path ? path : "pwise.log", "a");
        if (!g_file)
            rc = LOG_UNAVAILABLE;
    }
    if (rc == LOG_SUCCESS)
        g_type = type;
    unlock();
    return rc;
}

/* LoggingConfig.DeactivateProvider. */
int DeactivateProvider(void)
{
    lock();
    deactivate();
    unlock();
    return LOG_SUCCESS;
}

/* LoggingConfig.IsProviderActive. */
uint8_t IsInitialized(void)
{
    lock();
    uint8_t active = g_type != NO_PROVIDER;
    unlock();
    return active;
}

/* LoggingConfig.SetMaxMessageSize: returns the size in force before. */
uint32_t SetMaxMessageSize(uint32_t size)
{
    lock();
    uint32_t old = g_maxMessage;
    g_maxMessage = size;
    unlock();
    return old;
}
