/*
 * More of dmsgen's stand-in: the last error's message, which the DMS client's libraries share. The error is the one
 * that the client's API (dmscli's stand-in, loaded in the process) recorded last; NULL where no error occurred.
 */
#include <dlfcn.h>
#include <stddef.h>
#include <stdint.h>

const uint16_t *aaApi_GetLastErrorMessage(void)
{
    void *dmscli = dlopen("libdmscli.so", RTLD_LAZY | RTLD_NOLOAD);
    int (*error_id)(void) = dmscli ? (int (*)(void))dlsym(dmscli, "aaApi_GetLastErrorId") : NULL;
    const uint16_t *(*message)(void) = dmscli ? (const uint16_t *(*)(void))dlsym(dmscli, "aaApi_GetLastErrorMessage") : NULL;
    return (error_id && message && error_id() != 0) ? message() : NULL;
}
