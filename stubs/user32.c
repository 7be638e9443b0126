/*
 * Stand-in for Windows' user32.dll, written for this project over X11: built as
 * stubs/libuser32.so and reached by Mono through the dllmap entries in src/App.config.
 * It exports only the calls that bsCloseExplorerWindows makes, on the display named by
 * $DISPLAY (the one the program's own window uses). A window handle is an X window id,
 * and the top-level windows are the root window's children.
 */
#include <X11/Xlib.h>
#include <X11/extensions/XRes.h>
#include <stdint.h>
#include <string.h>

#define WM_CLOSE 0x10

typedef int (*EnumWindowsProc)(void *hWnd, int lParam);

static Display *display(void)
{
    static Display *dpy;

    if (!dpy)
        dpy = XOpenDisplay(NULL);
    return dpy;
}

/* The window's WM_NAME, to be freed with XFree, or NULL. */
static char *window_name(void *hWnd)
{
    char *name = NULL;

    if (!display() || !XFetchName(display(), (Window)(uintptr_t)hWnd, &name))
        return NULL;
    return name;
}

/* Calls enumFunc for each top-level window (the root window's children), in stacking order,
 * until it returns False. */
int EnumWindows(EnumWindowsProc enumFunc, int lParam)
{
    Window root, parent, *children = NULL;
    unsigned int count, i;

    if (!display())
        return 0;
    if (XQueryTree(display(), DefaultRootWindow(display()), &root, &parent, &children, &count)) {
        for (i = 0; i < count && enumFunc((void *)(uintptr_t)children[i], lParam); i++)
            ;
        if (children)
            XFree(children);
    }
    return 1;
}

void *GetShellWindow(void)
{
    return display() ? (void *)(uintptr_t)DefaultRootWindow(display()) : NULL;
}

int IsWindowVisible(void *hWnd)
{
    XWindowAttributes attributes;

    return display() && XGetWindowAttributes(display(), (Window)(uintptr_t)hWnd, &attributes)
        && attributes.map_state == IsViewable;
}

int GetWindowTextLength(void *hWnd)
{
    char *name = window_name(hWnd);
    int length = name ? (int)strlen(name) : 0;

    if (name)
        XFree(name);
    return length;
}

/* Copies at most nMaxCount - 1 bytes of the title and a terminating null. */
int GetWindowText(void *hWnd, char *lpString, int nMaxCount)
{
    char *name = window_name(hWnd);
    int length = 0;

    if (nMaxCount < 1)
        return 0;
    if (name) {
        length = (int)strlen(name);
        if (length > nMaxCount - 1)
            length = nMaxCount - 1;
        memcpy(lpString, name, length);
        XFree(name);
    }
    lpString[length] = '\0';
    return length;
}

/* The process id of the window's X client; X11 has no thread of a window, so the process's
 * main thread id, which on Linux is the process id, is returned, or 0 when none is known. */
unsigned int GetWindowThreadProcessId(void *hWnd, unsigned int *lpdwProcessId)
{
    XResClientIdSpec spec = { (XID)(uintptr_t)hWnd, XRES_CLIENT_ID_PID_MASK };
    XResClientIdValue *ids = NULL;
    long count = 0, i;
    pid_t pid = -1;

    if (display() && XResQueryClientIds(display(), 1, &spec, &count, &ids) == Success) {
        for (i = 0; i < count && pid == -1; i++)
            pid = XResGetClientPid(&ids[i]);
        XResClientIdsDestroy(count, ids);
    }
    if (pid == -1)
        pid = 0;
    if (lpdwProcessId)
        *lpdwProcessId = (unsigned int)pid;
    return (unsigned int)pid;
}

/* WM_CLOSE becomes X11's way to ask a window to close: a WM_PROTOCOLS client message naming
 * WM_DELETE_WINDOW. Other messages are not served. */
int PostMessage(void *hWnd, unsigned int Msg, intptr_t wParam, intptr_t lParam)
{
    XEvent event;

    if (!display() || !hWnd || Msg != WM_CLOSE)
        return 0;
    memset(&event, 0, sizeof event);
    event.xclient.type = ClientMessage;
    event.xclient.window = (Window)(uintptr_t)hWnd;
    event.xclient.message_type = XInternAtom(display(), "WM_PROTOCOLS", False);
    event.xclient.format = 32;
    event.xclient.data.l[0] = (long)XInternAtom(display(), "WM_DELETE_WINDOW", False);
    event.xclient.data.l[1] = CurrentTime;
    if (!XSendEvent(display(), event.xclient.window, False, NoEventMask, &event))
        return 0;
    XFlush(display());
    return 1;
}
