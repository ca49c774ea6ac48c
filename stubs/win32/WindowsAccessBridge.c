/* Stands in for the Java Access Bridge DLL (WindowsAccessBridge.dll), a host part: a plain
   stand-in with the entry points RalsaVia.JAB calls. No Java virtual machine runs here. When the
   environment variable JAB_WINDOWS names a text file at Windows_run, the Java windows and their
   accessible trees are the ones that file lists, one line each ('#' starts a comment):
     window HWND                                    a Java window (its number as 006 passes it)
     context ID PARENT X Y WIDTH HEIGHT ROLE|NAME|DESCRIPTION
                                                    a component of the last window; ID is its
                                                    nonzero handle, PARENT 0 for the window's own
                                                    context; ROLE as the bridge's English role text
     click ID / enter ID                            a mouse click on / mouse entering a component
   Each window is its own Java virtual machine (vmID 1, 2, ... in file order); a context's children
   are the contexts naming it as PARENT, in file order. The click and enter lines are passed, in
   order and 250 ms apart, to the mouse callbacks once they are set. Without the file no window is a
   Java window, no accessible context is found and the callbacks are never called. Types as the
   bridge's header has them: BOOL and vmID (a Windows long) are 32 bits, Java objects and windows
   are pointer-sized handles, wchar_t is 16 bits. */
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>

typedef int32_t BOOL;
typedef int32_t VMID;
typedef intptr_t JOBJECT;
typedef void (*MouseFP)(VMID vmID, JOBJECT event, JOBJECT source);

#define MAX_STRING_SIZE 1024
#define SHORT_STRING_SIZE 256

typedef struct {
    uint16_t name[MAX_STRING_SIZE];
    uint16_t description[MAX_STRING_SIZE];
    uint16_t role[SHORT_STRING_SIZE];
    uint16_t role_en_US[SHORT_STRING_SIZE];
    uint16_t states[SHORT_STRING_SIZE];
    uint16_t states_en_US[SHORT_STRING_SIZE];
    int32_t indexInParent, childrenCount, x, y, width, height;
    BOOL accessibleComponent, accessibleAction, accessibleSelection, accessibleText, accessibleInterfaces;
} AccessibleContextInfo;

typedef struct { JOBJECT id, parent; VMID vm; int32_t x, y, width, height; char *role, *name, *description; } Context;
typedef struct { intptr_t hwnd; JOBJECT top; } Window;
typedef struct { int clicked; JOBJECT source; } Event;
typedef struct { Window *windows; Context *contexts; Event *events; int nWindows, nContexts, nEvents; } Feed;

static Feed *volatile feed;
static Feed *passing;
static volatile MouseFP clickedFP, enteredFP;

/* Room for element n of an array whose capacity doubles at each power of two. */
static void *Grow(void *a, int n, size_t size) { return (n & (n - 1)) ? a : realloc(a, (n ? 2 * n : 1) * size); }

static char *Field(char **s)
{
    char *f = *s, *bar = strchr(f, '|');
    if (bar) { *bar = 0; *s = bar + 1; } else *s = f + strlen(f);
    return strdup(f);
}

static Feed *Read(const char *path)
{
    FILE *in = path && *path ? fopen(path, "r") : NULL;
    Feed *f;
    char line[4096];
    if (!in) return NULL;
    f = calloc(1, sizeof *f);
    while (fgets(line, sizeof line, in)) {
        long long id, parent;
        int32_t x, y, w, h;
        int n = 0;
        char *text;
        line[strcspn(line, "\r\n")] = 0;
        if (sscanf(line, "window %lli", &id) == 1) {
            f->windows = Grow(f->windows, f->nWindows, sizeof *f->windows);
            f->windows[f->nWindows].hwnd = (intptr_t)id;
            f->windows[f->nWindows++].top = 0;
        } else if (sscanf(line, "context %lli %lli %d %d %d %d %n", &id, &parent, &x, &y, &w, &h, &n) == 6 && n && id && f->nWindows) {
            Context *c;
            f->contexts = Grow(f->contexts, f->nContexts, sizeof *f->contexts);
            c = &f->contexts[f->nContexts++];
            c->id = (JOBJECT)id; c->parent = (JOBJECT)parent; c->vm = f->nWindows;
            c->x = x; c->y = y; c->width = w; c->height = h;
            text = line + n;
            c->role = Field(&text); c->name = Field(&text); c->description = Field(&text);
            if (!parent && !f->windows[f->nWindows - 1].top) f->windows[f->nWindows - 1].top = c->id;
        } else if (sscanf(line, "click %lli", &id) == 1 || sscanf(line, "enter %lli", &id) == 1) {
            f->events = Grow(f->events, f->nEvents, sizeof *f->events);
            f->events[f->nEvents].clicked = line[0] == 'c';
            f->events[f->nEvents++].source = (JOBJECT)id;
        }
    }
    fclose(in);
    return f;
}

static Context *Find(Feed *f, VMID vmID, JOBJECT ac)
{
    int i;
    for (i = 0; f && ac && i < f->nContexts; i++)
        if (f->contexts[i].id == ac && (!vmID || f->contexts[i].vm == vmID)) return &f->contexts[i];
    return NULL;
}

/* UTF-8 text into a NUL-terminated wchar_t field of size characters. */
static void Put(uint16_t *dst, const char *s, int size)
{
    const unsigned char *p = (const unsigned char *)s;
    int n = 0;
    while (*p && n < size - 1) {
        uint32_t ch = *p++;
        if (ch >= 0xE0 && p[0] && p[1]) { ch = (ch & 0x0F) << 12 | (p[0] & 0x3F) << 6 | (p[1] & 0x3F); p += 2; }
        else if (ch >= 0xC0 && p[0]) { ch = (ch & 0x1F) << 6 | (p[0] & 0x3F); p++; }
        dst[n++] = (uint16_t)ch;
    }
    dst[n] = 0;
}

/* Passes the feed's mouse events on while it is still the bridge's feed. */
static void *PassEvents(void *arg)
{
    Feed *f = arg;
    int i;
    for (i = 0; i < f->nEvents && feed == f; i++) {
        MouseFP fp;
        Context *c;
        usleep(250000);
        fp = f->events[i].clicked ? clickedFP : enteredFP;
        c = Find(f, 0, f->events[i].source);
        if (fp && c && feed == f) fp(c->vm, 0, c->id);
    }
    return NULL;
}

static void Started(MouseFP fp)
{
    pthread_t t;
    if (!fp || !feed || passing == feed) return;
    passing = feed;
    if (pthread_create(&t, NULL, PassEvents, feed) == 0) pthread_detach(t);
}

void Windows_run(void) { feed = Read(getenv("JAB_WINDOWS")); }

BOOL isJavaWindow(void *window)
{
    Feed *f = feed;
    int i;
    for (i = 0; f && i < f->nWindows; i++)
        if (f->windows[i].hwnd == (intptr_t)window) return 1;
    return 0;
}

BOOL getAccessibleContextFromHWND(void *window, VMID *vmID, JOBJECT *ac)
{
    Feed *f = feed;
    int i;
    *vmID = 0; *ac = 0;
    for (i = 0; f && i < f->nWindows; i++)
        if (f->windows[i].hwnd == (intptr_t)window && f->windows[i].top) {
            *vmID = i + 1; *ac = f->windows[i].top;
            return 1;
        }
    return 0;
}

BOOL getAccessibleContextInfo(VMID vmID, JOBJECT ac, AccessibleContextInfo *info)
{
    Feed *f = feed;
    Context *c = Find(f, vmID, ac);
    int i;
    if (!c || !vmID) return 0;
    memset(info, 0, sizeof *info);
    Put(info->name, c->name, MAX_STRING_SIZE);
    Put(info->description, c->description, MAX_STRING_SIZE);
    Put(info->role, c->role, SHORT_STRING_SIZE);
    Put(info->role_en_US, c->role, SHORT_STRING_SIZE);
    for (i = 0; i < f->nContexts; i++)
        if (f->contexts[i].parent == ac && f->contexts[i].vm == vmID) info->childrenCount++;
    if (!c->parent) info->indexInParent = -1;
    for (i = 0; c->parent && &f->contexts[i] < c; i++)
        if (f->contexts[i].parent == c->parent && f->contexts[i].vm == vmID) info->indexInParent++;
    info->x = c->x; info->y = c->y; info->width = c->width; info->height = c->height;
    info->accessibleComponent = 1;
    return 1;
}

JOBJECT getAccessibleParentFromContext(VMID vmID, JOBJECT ac)
{
    Context *c = vmID ? Find(feed, vmID, ac) : NULL;
    return c ? c->parent : 0;
}

JOBJECT getAccessibleChildFromContext(VMID vmID, JOBJECT ac, int32_t i)
{
    Feed *f = feed;
    int k;
    for (k = 0; vmID && ac && f && i >= 0 && k < f->nContexts; k++)
        if (f->contexts[k].parent == ac && f->contexts[k].vm == vmID && i-- == 0) return f->contexts[k].id;
    return 0;
}

void releaseJavaObject(VMID vmID, JOBJECT object) { (void)vmID; (void)object; }
void setMouseClickedFP(MouseFP fp) { clickedFP = fp; Started(fp); }
void setMouseEnteredFP(MouseFP fp) { enteredFP = fp; Started(fp); }
