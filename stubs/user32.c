/* Stand-in for the two calls of Windows' user32.dll that the project makes, for Mono on X11,
   which loads this libuser32.so for "user32.dll". */
#include <X11/Xlib.h>

/* X has no DPI virtualisation: every process already sees physical pixels. */
int SetProcessDPIAware(void) { return 1; }

/* Moves the pointer to (x, y) of the display named by DISPLAY. */
int SetCursorPos(int x, int y)
{
    Display *display = XOpenDisplay(NULL);
    if (display == NULL) return 0;
    XWarpPointer(display, None, DefaultRootWindow(display), 0, 0, 0, 0, x, y);
    XCloseDisplay(display);
    return 1;
}
