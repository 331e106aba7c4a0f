/*
 * Stand-in for advapi32, the Windows crypto API that the blob storage client (Microsoft.Azure.Storage.Common) calls
 * to check what it downloads when CloudStorageAccount.UseV1MD5 is false, as the deliverables library sets it at
 * sign-in; Mono has no advapi32. MD5 hashes only (the client asks for no other), handed on to OpenSSL's libcrypto.
 * Only the functions that the client calls.
 */
#include <stdint.h>
#include <stdlib.h>
#include <openssl/evp.h>

typedef int BOOL;
#define CALG_MD5 0x8003
#define HP_HASHVAL 0x2
#define HP_HASHSIZE 0x4

static int provider;

BOOL CryptAcquireContextW(uintptr_t *prov, const uint16_t *container, const uint16_t *name, uint32_t type, uint32_t flags)
{
    (void)container; (void)name; (void)type; (void)flags;
    *prov = (uintptr_t)&provider;
    return 1;
}

BOOL CryptReleaseContext(uintptr_t prov, uint32_t flags) { (void)prov; (void)flags; return 1; }

BOOL CryptCreateHash(uintptr_t prov, uint32_t algorithm, uintptr_t key, uint32_t flags, uintptr_t *hash)
{
    EVP_MD_CTX *ctx;
    (void)prov; (void)key; (void)flags;
    if (algorithm != CALG_MD5 || !(ctx = EVP_MD_CTX_new())) return 0;
    if (!EVP_DigestInit_ex(ctx, EVP_md5(), NULL)) { EVP_MD_CTX_free(ctx); return 0; }
    *hash = (uintptr_t)ctx;
    return 1;
}

BOOL CryptHashData(uintptr_t hash, const uint8_t *data, uint32_t length, uint32_t flags)
{
    (void)flags;
    return EVP_DigestUpdate((EVP_MD_CTX *)hash, data, length);
}

/* the hash value (ends the hash, as the API does) or its size */
BOOL CryptGetHashParam(uintptr_t hash, uint32_t param, uint8_t *data, uint32_t *length, uint32_t flags)
{
    unsigned int n = 0;
    (void)flags;
    if (param == HP_HASHSIZE) {
        if (data && *length >= 4) *(uint32_t *)data = 16;
        *length = 4;
        return 1;
    }
    if (param != HP_HASHVAL) return 0;
    if (!data) { *length = 16; return 1; }
    if (*length < 16 || !EVP_DigestFinal_ex((EVP_MD_CTX *)hash, data, &n)) return 0;
    *length = n;
    return 1;
}

BOOL CryptDestroyHash(uintptr_t hash) { EVP_MD_CTX_free((EVP_MD_CTX *)hash); return 1; }
