/* Stand-in for an Internet Explorer frame window (IE is not on this machine): "iexplore URL"
 * opens a top-level window of class IEFrame titled URL and draws its title, again whenever
 * the title changes. Its title is its location: stubs/Shell reads it and navigates by setting it. */
#include <X11/Xlib.h>
#include <X11/Xatom.h>
#include <X11/Xutil.h>

int main(int argc, char **argv)
{
    Display *d = XOpenDisplay(NULL);
    if (!d || argc < 2)
        return 1;
    Window w = XCreateSimpleWindow(d, DefaultRootWindow(d), 100, 200, 800, 40, 1,
                                   BlackPixel(d, 0), WhitePixel(d, 0));
    XClassHint hint = { "iexplore", "IEFrame" };
    XSetClassHint(d, w, &hint);
    Xutf8SetWMProperties(d, w, argv[1], NULL, NULL, 0, NULL, NULL, NULL);
    XSelectInput(d, w, ExposureMask | PropertyChangeMask);
    XMapWindow(d, w);
    for (;;) {
        XEvent ev;
        XTextProperty title;
        XNextEvent(d, &ev);
        if (ev.type == PropertyNotify && ev.xproperty.atom != XA_WM_NAME)
            continue;
        XClearWindow(d, w);
        if (XGetWMName(d, w, &title)) {
            XDrawString(d, w, DefaultGC(d, 0), 10, 25, (char *)title.value, title.nitems);
            XFree(title.value);
        }
    }
}
