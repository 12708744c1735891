/*
 * Stand-in for Windows' user32.dll, which Mono on X11 does not have. It is not Windows code:
 * it answers the Declares of NativeMethods (src/modMolecule.vb) through Xlib, for exactly the
 * functions that Molecule calls. Mono finds it as libuser32.dll.so beside Molecule.exe.
 * A window handle here is an X window id, as Mono gives for a control's Handle.
 * GetWindowDpiAwarenessContext and SetThreadDpiAwarenessContext are left out on purpose:
 * Program.Main takes their absence as an older Windows.
 */
#include <stdio.h>
#include <X11/Xlib.h>
#include <X11/Xatom.h>

typedef struct { int left, top, right, bottom; } RECT;

static Display *display;
static int failed;

static Display *Connection(void)
{
    if (!display)
        display = XOpenDisplay(NULL);
    return display;
}

/* Records an X error (such as BadWindow) instead of letting Xlib end the process. */
static int CatchError(Display *d, XErrorEvent *e)
{
    (void)d; (void)e;
    failed = 1;
    return 0;
}

/* Xlib has one error handler for the whole process, and Mono has its own: ours stands in only
 * between Watch and Settle, which tells whether the requests between them all succeeded. */
static int (*monoHandler)(Display *, XErrorEvent *);

static void Watch(void)
{
    XSync(display, False);
    failed = 0;
    monoHandler = XSetErrorHandler(CatchError);
}

static int Settle(void)
{
    XSync(display, False);
    XSetErrorHandler(monoHandler);
    return !failed;
}

/* Reads the attributes of a window; 0 when it does not exist. */
static int Attributes(Window window, XWindowAttributes *attributes)
{
    if (!Connection() || !window)
        return 0;
    Watch();
    Status status = XGetWindowAttributes(display, window, attributes);
    return Settle() && status;
}

/* True while the window exists. */
int IsWindow(Window window)
{
    XWindowAttributes attributes;
    return Attributes(window, &attributes);
}

/* X11 has no process DPI mode to set. */
int SetProcessDPIAware(void)
{
    return 1;
}

static Atom LongName(int index)
{
    char name[32];
    snprintf(name, sizeof name, "USER32_WINDOW_LONG_%d", index);
    return XInternAtom(Connection(), name, False);
}

/* The value last set for the window at this index, kept as a property of the X window; 0 if none. */
int GetWindowLong(Window window, int index)
{
    Atom type;
    int format, value = 0;
    unsigned long count, after;
    unsigned char *data = NULL;

    if (!IsWindow(window))
        return 0;
    if (XGetWindowProperty(display, window, LongName(index), 0, 1, False, XA_INTEGER, &type, &format,
                           &count, &after, &data) == Success && data) {
        if (type == XA_INTEGER && format == 32 && count == 1)
            value = (int)*(long *)data;
        XFree(data);
    }
    return value;
}

/* Keeps the value for the window and returns the one before. */
int SetWindowLong(Window window, int index, int value)
{
    int before = GetWindowLong(window, index);
    long stored = value;

    if (display && window) {
        Watch();
        XChangeProperty(display, window, LongName(index), XA_INTEGER, 32, PropModeReplace,
                        (unsigned char *)&stored, 1);
        Settle();
    }
    return before;
}

/* Puts the form's top-level window (the X parent of the handle Mono gives) into newParent at
 * 0,0 and returns the parent that it had. */
Window SetParent(Window child, Window newParent)
{
    Window root, parent, *children;
    unsigned int count;

    if (!IsWindow(child) || !XQueryTree(display, child, &root, &parent, &children, &count))
        return 0;
    if (children)
        XFree(children);

    Window topLevel = parent, before;
    if (!XQueryTree(display, topLevel, &root, &before, &children, &count))
        return 0;
    if (children)
        XFree(children);

    Watch();
    XReparentWindow(display, topLevel, newParent ? newParent : root, 0, 0);
    return Settle() ? before : 0;
}

/* 0, 0, width and height of the window; false for a window that does not exist. */
int GetClientRect(Window window, RECT *rect)
{
    XWindowAttributes attributes;

    if (!Attributes(window, &attributes))
        return 0;
    rect->left = 0;
    rect->top = 0;
    rect->right = attributes.width;
    rect->bottom = attributes.height;
    return 1;
}
