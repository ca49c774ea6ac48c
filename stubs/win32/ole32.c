/* Stand-in for ole32.dll (Windows): the entry points the code calls, with plain results
   (out-pointers NULL, GUIDs zeroed); no emulation of Windows. There is no COM here, so each
   call answers with the HRESULT of a machine where nothing is registered or running.
   The build compiles it to libole32.so beside each assembly, where Mono finds it for
   "ole32.dll". One line per entry point, in name order. */
#include <stdint.h>
#include <string.h>

#define E_FAIL ((int32_t)0x80004005)
#define CO_E_CLASSSTRING ((int32_t)0x800401F3)
#define REGDB_E_CLASSNOTREG ((int32_t)0x80040154)

int32_t CLSIDFromProgID(const uint16_t *lpszProgID, void *lpclsid) { memset(lpclsid, 0, 16); return CO_E_CLASSSTRING; }
int32_t CLSIDFromProgIDEx(const uint16_t *lpszProgID, void *lpclsid) { memset(lpclsid, 0, 16); return CO_E_CLASSSTRING; }
int32_t CreateBindCtx(uint32_t reserved, void **ppbc) { *ppbc = NULL; return E_FAIL; }
int32_t GetRunningObjectTable(uint32_t reserved, void **pprot) { *pprot = NULL; return E_FAIL; }
int32_t ProgIDFromCLSID(const void *clsid, uint16_t **lplpszProgID) { *lplpszProgID = NULL; return REGDB_E_CLASSNOTREG; }
