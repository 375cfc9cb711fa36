/*
 * Stand-in for the Windows ZLib.dll under Mono on Linux: compress2 and
 * uncompress with the 32-bit lengths the C# declarations pass, handed on to
 * the machine's zlib (whose uLong is 64-bit here).
 */
#include <dlfcn.h>
#include <stddef.h>
#include <stdint.h>

typedef int (*zfunc)(unsigned char *, unsigned long *, const unsigned char *, unsigned long, int);

/* The real zlib function of that name (this library exports the same names). */
static void *real(const char *name)
{
    static void *z;
    if (!z) z = dlopen("libz.so.1", RTLD_NOW | RTLD_LOCAL);
    return z ? dlsym(z, name) : NULL;
}

int compress2(unsigned char *dest, uint32_t *destLen, const unsigned char *src, uint32_t srcLen, int level)
{
    zfunc f = (zfunc)real("compress2");
    unsigned long n = *destLen;
    int r = f ? f(dest, &n, src, srcLen, level) : -6 /* Z_VERSION_ERROR */;
    *destLen = (uint32_t)n;
    return r;
}

int uncompress(unsigned char *dest, uint32_t *destLen, const unsigned char *src, uint32_t srcLen)
{
    int (*f)(unsigned char *, unsigned long *, const unsigned char *, unsigned long) =
        (int (*)(unsigned char *, unsigned long *, const unsigned char *, unsigned long))real("uncompress");
    unsigned long n = *destLen;
    int r = f ? f(dest, &n, src, srcLen) : -6;
    *destLen = (uint32_t)n;
    return r;
}
