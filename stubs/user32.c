/* Stand-in for Windows' user32: the window calls the plugin makes, done on X windows with Xlib.
 * A window handle is the X window id; handle 0 as a parent means the root window. Messages go as
 * ClientMessages of type USER32_MESSAGE carrying message, wParam and lParam. Calls may come from
 * any thread: they share one connection behind a lock. */
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <pthread.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define SWP_NOSIZE 0x1
#define SWP_NOMOVE 0x2
#define SWP_NOZORDER 0x4
#define SWP_SHOWWINDOW 0x40
#define SWP_HIDEWINDOW 0x80
#define HWND_TOP 0
#define HWND_BOTTOM 1
#define HWND_TOPMOST (-1)

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static Display *dpy;
static int (*host_handler)(Display *, XErrorEvent *);

/* A window that is gone makes the call fail instead of ending the process. */
static int on_error(Display *d, XErrorEvent *e)
{
    if (d != dpy && host_handler)
        return host_handler(d, e);
    return 0;
}

static Display *begin(void)
{
    pthread_mutex_lock(&lock);
    if (!dpy && (dpy = XOpenDisplay(NULL)))
        host_handler = XSetErrorHandler(on_error);
    return dpy;
}

static int end(int result)
{
    if (dpy)
        XSync(dpy, False);
    pthread_mutex_unlock(&lock);
    return result;
}

static Window parent_of(Window w)
{
    Window root, parent, *children;
    unsigned int n;
    if (!XQueryTree(dpy, w, &root, &parent, &children, &n))
        return 0;
    if (children)
        XFree(children);
    return parent == root ? 0 : parent;
}

static int matches(Window w, const char *cls, const char *title)
{
    int ok = 1;
    if (title) {
        char *name = NULL;
        ok = XFetchName(dpy, w, &name) && name && strcasecmp(name, title) == 0;
        if (name)
            XFree(name);
    }
    if (ok && cls) {
        XClassHint hint = {0};
        ok = XGetClassHint(dpy, w, &hint) && hint.res_class && strcasecmp(hint.res_class, cls) == 0;
        if (hint.res_name)
            XFree(hint.res_name);
        if (hint.res_class)
            XFree(hint.res_class);
    }
    return ok;
}

/* The first child of parent (0: the root) after the child given (0: from the first) that has
 * the class and title asked for (NULL: any). */
static Window find_child(Window parent, Window after, const char *cls, const char *title)
{
    Window root, up, *children, found = 0;
    unsigned int n, i;
    if (!XQueryTree(dpy, parent ? parent : DefaultRootWindow(dpy), &root, &up, &children, &n))
        return 0;
    for (i = 0; i < n && after; i++)
        if (children[i] == after)
            after = 0;
    if (after)
        i = n;
    for (; i < n && !found; i++)
        if (matches(children[i], cls, title))
            found = children[i];
    if (children)
        XFree(children);
    return found;
}

int FindWindow(const char *cls, const char *title)
{
    if (!begin())
        return end(0);
    return end((int)find_child(0, 0, cls, title));
}

int FindWindowEx(int parent, int after, const char *cls, const char *title)
{
    if (!begin())
        return end(0);
    return end((int)find_child(parent, after, cls, title));
}

int GetParent(int w)
{
    if (!begin())
        return end(0);
    return end((int)parent_of(w));
}

int GetWindowText(int w, char *text, int size)
{
    char *name = NULL;
    int n = 0;
    if (size <= 0 || !begin())
        return end(0);
    if (XFetchName(dpy, w, &name) && name) {
        n = (int)strlen(name) < size - 1 ? (int)strlen(name) : size - 1;
        memcpy(text, name, n);
        XFree(name);
    }
    text[n] = 0;
    return end(n);
}

int MoveWindow(int w, int x, int y, int width, int height, int repaint)
{
    if (!begin() || width <= 0 || height <= 0)
        return end(0);
    XMoveResizeWindow(dpy, w, x, y, width, height);
    return end(1);
}

int PostMessageA(int w, int message, int wParam, int lParam)
{
    XEvent ev = {0};
    if (!begin())
        return end(0);
    ev.xclient.type = ClientMessage;
    ev.xclient.window = w;
    ev.xclient.message_type = XInternAtom(dpy, "USER32_MESSAGE", False);
    ev.xclient.format = 32;
    ev.xclient.data.l[0] = message;
    ev.xclient.data.l[1] = wParam;
    ev.xclient.data.l[2] = lParam;
    return end(XSendEvent(dpy, w, False, NoEventMask, &ev) != 0);
}

int SendMessageA(int w, int message, int wParam, int lParam)
{
    return PostMessageA(w, message, wParam, lParam) ? 0 : -1;
}

int SetParent(int child, int parent)
{
    Window old;
    if (!begin())
        return end(0);
    old = parent_of(child);
    XReparentWindow(dpy, child, parent ? (Window)parent : DefaultRootWindow(dpy), 0, 0);
    XMapWindow(dpy, child);
    return end((int)old);
}

int SetWindowPos(int w, int after, int x, int y, int cx, int cy, int flags)
{
    if (!begin())
        return end(0);
    if (!(flags & SWP_NOMOVE) && !(flags & SWP_NOSIZE) && cx > 0 && cy > 0)
        XMoveResizeWindow(dpy, w, x, y, cx, cy);
    else if (!(flags & SWP_NOMOVE))
        XMoveWindow(dpy, w, x, y);
    else if (!(flags & SWP_NOSIZE) && cx > 0 && cy > 0)
        XResizeWindow(dpy, w, cx, cy);
    if (!(flags & SWP_NOZORDER) && (after == HWND_TOP || after == HWND_TOPMOST))
        XRaiseWindow(dpy, w);
    else if (!(flags & SWP_NOZORDER) && after == HWND_BOTTOM)
        XLowerWindow(dpy, w);
    if (flags & SWP_SHOWWINDOW)
        XMapWindow(dpy, w);
    if (flags & SWP_HIDEWINDOW)
        XUnmapWindow(dpy, w);
    return end(1);
}

/* 0 hides the window, any other command shows it; the result tells whether it was shown. */
int ShowWindow(int w, int command)
{
    XWindowAttributes a;
    int shown;
    if (!begin())
        return end(0);
    shown = XGetWindowAttributes(dpy, w, &a) && a.map_state != IsUnmapped;
    if (command == 0)
        XUnmapWindow(dpy, w);
    else
        XMapWindow(dpy, w);
    return end(shown);
}
