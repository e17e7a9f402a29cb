/* Stand-in for the three loading calls of Windows' kernel32.dll that Mapi.vb makes (LoadLibrary,
 * GetProcAddress, FreeLibrary), over dlopen, dlsym and dlclose. Mono reaches it through the dllmap
 * in MapiDotNet.dll.config. */
#include <dlfcn.h>
#include <stdlib.h>
#include <string.h>

void *LoadLibrary(const char *fileName)
{
    char *path = strdup(fileName);
    for (char *c = path; *c; c++)
        if (*c == '\\')
            *c = '/';
    void *module = dlopen(path, RTLD_NOW);
    free(path);
    return module;
}

void *GetProcAddress(void *module, const char *procName)
{
    return dlsym(module, procName);
}

int FreeLibrary(void *module)
{
    return dlclose(module) == 0;
}
