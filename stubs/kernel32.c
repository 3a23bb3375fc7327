/* Stand-in for Windows' Kernel32.dll: the three functions that toolVb's SevenZip class calls,
   on top of the dynamic loader. Preloaded (LD_PRELOAD), since Mono looks kernel32.dll up
   among the symbols already in the process. */
#include <dlfcn.h>

void *LoadLibrary(const char *name) { return dlopen(name, RTLD_NOW); }

void *GetProcAddress(void *module, const char *name) { return dlsym(module, name); }

int FreeLibrary(void *module) { return dlclose(module) == 0; }
