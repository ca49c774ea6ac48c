/* Stand-in for shell32.dll (Windows): the entry points the code calls, with plain results
   (0 / FALSE / NULL); no emulation of Windows. The build compiles it to libshell32.so beside
   each assembly, where Mono finds it for "shell32.dll". One line per entry point, in name order. */
#include <stdint.h>

uintptr_t SHAppBarMessage(uint32_t dwMessage, void *pData) { return 0; } /* APPBARDATA left as is: callers send ABM_REMOVE, which writes nothing back */
