/* Stand-in for user32.dll (Windows): the entry points the code calls, with plain results
   (0 / FALSE / NULL, out-structures zeroed); no emulation of Windows. The build compiles it
   to libuser32.so beside each assembly, where Mono finds it for Lib "user32" and "user32.dll".
   One line per entry point, in name order; the exported name is the Alias/EntryPoint if given. */
#include <stdint.h>
#include <string.h>

void *BeginDeferWindowPos(int32_t nNumWindows) { return NULL; }
void *DeferWindowPos(void *hWinPosInfo, void *hWnd, void *hWndInsertAfter, int32_t x, int32_t y, int32_t cx, int32_t cy, uint32_t uFlags) { return NULL; }
int32_t EndDeferWindowPos(void *hWinPosInfo) { return 0; }
int32_t GetAsyncKeyState(int32_t vKey) { return 0; } /* SHORT on Windows; 32 bits wide for the Integer callers */
void *GetKeyboardLayout(uint32_t idThread) { return NULL; }
int32_t GetKeyboardState(uint8_t *lpKeyState) { return 0; } /* fails, buffer left as is (callers pass 255 bytes, not 256) */
int32_t GetWindowLongA(void *hWnd, int32_t nIndex) { return 0; }
int32_t GetWindowRect(void *hWnd, int32_t *lpRect) { memset(lpRect, 0, 4 * sizeof(int32_t)); return 0; }
uint32_t MapVirtualKeyA(uint32_t uCode, uint32_t uMapType) { return 0; }
intptr_t SendMessageA(void *hWnd, uint32_t Msg, uintptr_t wParam, intptr_t lParam) { return 0; }
int32_t SetForegroundWindow(void *hWnd) { return 0; }
int32_t SetWindowLongA(void *hWnd, int32_t nIndex, int32_t dwNewLong) { return 0; }
int32_t SetWindowPos(void *hWnd, void *hWndInsertAfter, int32_t X, int32_t Y, int32_t cx, int32_t cy, uint32_t uFlags) { return 0; }
int32_t ShowWindow(void *hWnd, int32_t nCmdShow) { return 0; }
int32_t ToAsciiEx(uint32_t uVirtKey, uint32_t uScanCode, const uint8_t *lpKeyState, uint16_t *lpChar, uint32_t uFlags, void *dwhkl) { *lpChar = 0; return 0; }
void *WindowFromPoint(int32_t x, int32_t y) { return NULL; } /* POINT by value, as the callers pass it: two 32-bit halves */
int32_t CallNextHookEx(void *hhk, int32_t nCode, uintptr_t wParam, void *lParam) { return 0; }
int32_t EnumChildWindows(void *hWndParent, void *lpEnumFunc, intptr_t lParam) { return 0; } /* no windows: the callback is never called */
int32_t EnumThreadWindows(uint32_t dwThreadId, void *lpfn, intptr_t lParam) { return 0; }
int32_t GetClassLongA(void *hWnd, int32_t nIndex) { return 0; }
int32_t GetClassNameA(void *hWnd, char *lpClassName, int32_t nMaxCount) { if (nMaxCount > 0) lpClassName[0] = 0; return 0; }
void *GetDesktopWindow(void) { return NULL; }
void *GetForegroundWindow(void) { return NULL; }
void *GetMenu(void *hWnd) { return NULL; }
int32_t GetMenuItemRect(void *hWnd, void *hMenu, uint32_t uItem, int32_t *lprcItem) { memset(lprcItem, 0, 4 * sizeof(int32_t)); return 0; }
int32_t GetMenuStringA(void *hMenu, uint32_t uIDItem, char *lpString, int32_t cchMax, uint32_t flags) { if (lpString && cchMax > 0) lpString[0] = 0; return 0; }
void *GetParent(void *hWnd) { return NULL; }
void *GetWindow(void *hWnd, uint32_t uCmd) { return NULL; } /* no windows: no child, no next */
int32_t GetWindowInfo(void *hwnd, void *pwi) { memset(pwi, 0, 60); return 0; } /* WINDOWINFO: 60 bytes */
int32_t GetWindowTextA(void *hWnd, char *lpString, int32_t nMaxCount) { if (nMaxCount > 0) lpString[0] = 0; return 0; }
int32_t GetWindowTextLengthA(void *hWnd) { return 0; }
uint32_t GetWindowThreadProcessId(void *hWnd, uint32_t *lpdwProcessId) { if (lpdwProcessId) *lpdwProcessId = 0; return 0; }
int32_t MapWindowPoints(void *hWndFrom, void *hWndTo, void *lpPoints, uint32_t cPoints) { return 0; } /* points left as they are */
intptr_t SendMessageTimeoutA(void *hWnd, uint32_t Msg, uintptr_t wParam, intptr_t lParam, uint32_t fuFlags, uint32_t uTimeout, uintptr_t *lpdwResult) { if (lpdwResult) *lpdwResult = 0; return 0; }
void *SetWindowsHookExA(int32_t idHook, void *lpfn, void *hmod, uint32_t dwThreadId) { return NULL; }
int32_t UnhookWindowsHookEx(void *hhk) { return 0; }
