/* Stand-in for psapi.dll (Windows): the entry points the code calls, with plain results
   (0 / FALSE / NULL); no emulation of Windows. The build compiles it to libpsapi.so beside each
   assembly, where Mono finds it for Lib "psapi". One line per entry point, in name order. */
#include <stdint.h>

uint32_t GetProcessImageFileNameA(void *hProcess, char *lpImageFileName, uint32_t nSize) { if (nSize > 0) lpImageFileName[0] = 0; return 0; }
