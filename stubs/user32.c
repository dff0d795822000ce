/* Stand-in for Windows' user32.dll (not on this machine), built as libuser32.so beside
 * YahooBbsKeyOp.exe: the members that the program and stubs/Shell call, done with X11.
 * Hotkeys are key grabs on the root window; one thread turns their key presses into
 * WM_HOTKEY messages posted to the registering window the way Mono's WinForms reads them. */
#include <X11/Xlib.h>
#include <X11/Xatom.h>
#include <X11/Xutil.h>
#include <X11/keysym.h>
#include <pthread.h>
#include <stdlib.h>
#include <string.h>

#define MOD_MASKS(m) ((((m) & 1) ? Mod1Mask : 0) | (((m) & 2) ? ControlMask : 0) | (((m) & 4) ? ShiftMask : 0))
#define MAX_HOTKEYS 64

static Display *dpy;
static Atom postMessageAtom;
static struct { long hwnd; int id, mod, vk; KeyCode code; } hotkeys[MAX_HOTKEYS];
static int hotkeyCount;

static void *deliver_hotkeys(void *unused)
{
    XEvent ev;
    for (;;) {
        XNextEvent(dpy, &ev);
        if (ev.type != KeyPress)
            continue;
        for (int i = 0; i < hotkeyCount; i++) {
            if (!hotkeys[i].hwnd || hotkeys[i].code != ev.xkey.keycode
                || MOD_MASKS(hotkeys[i].mod) != (ev.xkey.state & (Mod1Mask | ControlMask | ShiftMask)))
                continue;
            XEvent msg = { 0 };
            msg.xclient.type = ClientMessage;
            msg.xclient.window = hotkeys[i].hwnd;
            msg.xclient.message_type = postMessageAtom;
            msg.xclient.format = 32;
            msg.xclient.data.l[0] = hotkeys[i].hwnd;
            msg.xclient.data.l[1] = 0x312;
            msg.xclient.data.l[2] = hotkeys[i].id;
            msg.xclient.data.l[3] = ((long)hotkeys[i].vk << 16) | hotkeys[i].mod;
            XSendEvent(dpy, hotkeys[i].hwnd, False, NoEventMask, &msg);
            XFlush(dpy);
        }
    }
    return unused;
}

static Display *display(void)
{
    if (!dpy) {
        pthread_t reader;
        XInitThreads();
        dpy = XOpenDisplay(NULL);
        postMessageAtom = XInternAtom(dpy, "_SWF_PostMessageAtom", False);
        pthread_create(&reader, NULL, deliver_hotkeys, NULL);
    }
    return dpy;
}

static KeySym keysym_of(int vk)
{
    switch (vk) {
    case 0x08: return XK_BackSpace;
    case 0x0D: return XK_Return;
    case 0x20: return XK_space;
    case 0x25: return XK_Left;
    case 0x26: return XK_Up;
    case 0x27: return XK_Right;
    case 0x28: return XK_Down;
    case 0x2D: return XK_Insert;
    }
    if (vk >= 0x70 && vk <= 0x7B) return XK_F1 + (vk - 0x70);
    return NoSymbol;
}

int RegisterHotKey(long hwnd, int id, int mod, int vk)
{
    Display *d = display();
    KeySym sym = keysym_of(vk);
    if (sym == NoSymbol || hotkeyCount == MAX_HOTKEYS)
        return 0;
    KeyCode code = XKeysymToKeycode(d, sym);
    hotkeys[hotkeyCount].hwnd = hwnd;
    hotkeys[hotkeyCount].id = id;
    hotkeys[hotkeyCount].mod = mod;
    hotkeys[hotkeyCount].vk = vk;
    hotkeys[hotkeyCount].code = code;
    hotkeyCount++;
    XGrabKey(d, code, MOD_MASKS(mod), DefaultRootWindow(d), False, GrabModeAsync, GrabModeAsync);
    XFlush(d);
    return 1;
}

int UnregisterHotKey(long hwnd, int id)
{
    Display *d = display();
    for (int i = 0; i < hotkeyCount; i++) {
        if (hotkeys[i].hwnd == hwnd && hotkeys[i].id == id) {
            XUngrabKey(d, hotkeys[i].code, MOD_MASKS(hotkeys[i].mod), DefaultRootWindow(d));
            XFlush(d);
            hotkeys[i].hwnd = 0;
            return 1;
        }
    }
    return 0;
}

int GetForegroundWindow(void)
{
    Display *d = display();
    Window focus, root, parent, *children;
    unsigned int n;
    int revert;
    XGetInputFocus(d, &focus, &revert);
    if (focus == None || focus == PointerRoot)
        return 0;
    for (;;) {
        if (!XQueryTree(d, focus, &root, &parent, &children, &n))
            return 0;
        if (children)
            XFree(children);
        if (parent == root)
            return (int)focus;
        focus = parent;
    }
}

/* The title as UTF-8 (_NET_WM_NAME, else WM_NAME); the caller frees it. */
static char *title_of(Display *d, Window w)
{
    const char *names[] = { "_NET_WM_NAME", "WM_NAME" };
    for (int i = 0; i < 2; i++) {
        Atom type;
        int format;
        unsigned long count, rest;
        unsigned char *value = NULL;
        if (XGetWindowProperty(d, w, XInternAtom(d, names[i], False), 0, 4096, False, AnyPropertyType,
                               &type, &format, &count, &rest, &value) == Success && value) {
            if (type != None)
                return (char *)value;
            XFree(value);
        }
    }
    return NULL;
}

long FindWindowEx(long parent, long after, const char *className, const char *title)
{
    Display *d = display();
    Window root, up, *children;
    unsigned int n;
    long found = 0;
    if (!XQueryTree(d, parent ? (Window)parent : DefaultRootWindow(d), &root, &up, &children, &n))
        return 0;
    unsigned int i = 0;
    if (after)
        while (i < n && children[i++] != (Window)after)
            ;
    for (; i < n && !found; i++) {
        int fits = 1;
        if (className) {
            XClassHint hint = { 0 };
            fits = XGetClassHint(d, children[i], &hint) && strcmp(hint.res_class, className) == 0;
            XFree(hint.res_name);
            XFree(hint.res_class);
        }
        if (fits && title) {
            char *text = title_of(d, children[i]);
            fits = text && strcmp(text, title) == 0;
            if (text)
                XFree(text);
        }
        if (fits)
            found = children[i];
    }
    if (children)
        XFree(children);
    return found;
}

long FindWindow(const char *className, const char *title)
{
    return FindWindowEx(0, 0, className, title);
}

int GetWindowText(long hwnd, char *buffer, int size)
{
    char *text = title_of(display(), hwnd);
    if (size <= 0)
        return 0;
    strncpy(buffer, text ? text : "", size - 1);
    buffer[size - 1] = 0;
    if (text)
        XFree(text);
    return strlen(buffer);
}

int SetWindowText(long hwnd, const char *text)
{
    Display *d = display();
    Atom utf8 = XInternAtom(d, "UTF8_STRING", False);
    XChangeProperty(d, hwnd, XInternAtom(d, "_NET_WM_NAME", False), utf8, 8, PropModeReplace,
                    (const unsigned char *)text, strlen(text));
    XChangeProperty(d, hwnd, XA_WM_NAME, utf8, 8, PropModeReplace, (const unsigned char *)text, strlen(text));
    XFlush(d);
    return 1;
}
