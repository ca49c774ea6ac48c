/* Stand-in for advapi32.dll (Windows): the entry points the code calls, with plain results
   (0 / FALSE / NULL); no emulation of Windows. The build compiles it to libadvapi32.so beside
   each assembly, where Mono finds it for "advapi32.dll". One line per entry point, in name order. */
#include <stdint.h>

int32_t GetUserNameA(char *lpBuffer, uint32_t *pcbBuffer) { return 0; }
