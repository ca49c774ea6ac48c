/* Stand-in for kernel32.dll (Windows): the entry points the code calls, with plain results
   (0 / FALSE / NULL); no emulation of Windows. The build compiles it to libkernel32.so beside
   each assembly. Mono's own /etc/mono/config maps "kernel32.dll" to its internals, so only an
   assembly whose <name>.dll.config holds <dllmap dll="i:kernel32.dll" target="libkernel32.so" />
   reaches it. One line per entry point, in name order. */
#include <stdint.h>

int32_t FreeLibrary(void *hLibModule) { return 0; }
void *LoadLibraryW(const uint16_t *lpLibFileName) { return 0; }
int32_t CloseHandle(void *hObject) { return 0; }
void *OpenProcess(uint32_t dwDesiredAccess, int32_t bInheritHandle, uint32_t dwProcessId) { return 0; }
int32_t QueryDosDeviceA(const char *lpDeviceName, char *lpTargetPath, uint32_t ucchMax) { return 0; }
int32_t QueryFullProcessImageNameA(void *hProcess, uint32_t dwFlags, char *lpExeName, uint32_t *lpdwSize) { return 0; }
int32_t ReadProcessMemory(void *hProcess, const void *lpBaseAddress, void *lpBuffer, uintptr_t nSize, uintptr_t *lpNumberOfBytesRead) { return 0; }
void *VirtualAllocEx(void *hProcess, void *lpAddress, uintptr_t dwSize, uint32_t flAllocationType, uint32_t flProtect) { return 0; }
int32_t VirtualFreeEx(void *hProcess, void *lpAddress, uintptr_t dwSize, uint32_t dwFreeType) { return 0; }
int32_t WriteProcessMemory(void *hProcess, void *lpBaseAddress, const void *lpBuffer, uintptr_t nSize, uintptr_t *lpNumberOfBytesWritten) { return 0; }
