/* Stands in for the Java Access Bridge DLL (WindowsAccessBridge.dll), a host part: a plain
   stand-in with the entry points RalsaVia.JAB calls. No Java virtual machine runs here, so no
   window is a Java window, no accessible context is found and the mouse callbacks it is handed
   are never called. Types as the bridge's header has them: BOOL and vmID (a Windows long) are
   32 bits, Java objects and windows are pointer-sized handles. */
#include <stdint.h>

typedef int32_t BOOL;
typedef int32_t VMID;
typedef intptr_t JOBJECT;
typedef void (*MouseFP)(VMID vmID, JOBJECT event, JOBJECT source);

void Windows_run(void) {}
BOOL isJavaWindow(void *window) { (void)window; return 0; }
BOOL getAccessibleContextFromHWND(void *window, VMID *vmID, JOBJECT *ac) { (void)window; *vmID = 0; *ac = 0; return 0; }
BOOL getAccessibleContextInfo(VMID vmID, JOBJECT ac, void *info) { (void)vmID; (void)ac; (void)info; return 0; }
JOBJECT getAccessibleParentFromContext(VMID vmID, JOBJECT ac) { (void)vmID; (void)ac; return 0; }
JOBJECT getAccessibleChildFromContext(VMID vmID, JOBJECT ac, int32_t i) { (void)vmID; (void)ac; (void)i; return 0; }
void releaseJavaObject(VMID vmID, JOBJECT object) { (void)vmID; (void)object; }
void setMouseClickedFP(MouseFP fp) { (void)fp; }
void setMouseEnteredFP(MouseFP fp) { (void)fp; }
