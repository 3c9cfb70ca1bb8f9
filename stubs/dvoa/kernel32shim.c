/* Replacement for the three kernel32.dll entry points that RoutingLib declares (RouteCalculation.cs:
 * LoadLibrary, GetProcAddress, FreeLibrary), written for this project so that Mono on Linux can load
 * the propagation engine stand-in (dvoa.c). RoutingLib.dll.config maps kernel32.dll to this library;
 * each call goes to dlopen, dlsym or dlclose, and a Windows path (backslashes) is turned into a '/' path. */
#include <dlfcn.h>
#include <stdlib.h>
#include <string.h>

void *LoadLibrary(const char *path)
{
    char *unix_path;
    char *p;
    void *handle;

    if (path == NULL)
        return NULL;
    unix_path = strdup(path);
    if (unix_path == NULL)
        return NULL;
    for (p = unix_path; *p; p++)
        if (*p == '\\')
            *p = '/';
    handle = dlopen(unix_path, RTLD_NOW | RTLD_LOCAL);
    free(unix_path);
    return handle;
}

void *GetProcAddress(void *module, const char *name)
{
    if (module == NULL || name == NULL)
        return NULL;
    return dlsym(module, name);
}

/* A Win32 BOOL: non-zero on success. */
int FreeLibrary(void *module)
{
    return module != NULL && dlclose(module) == 0;
}
