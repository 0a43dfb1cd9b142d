/* Stand-in for Windows' user32.dll: only keybd_event, which KB (003_WjDataGrid) calls.
 * It presses or releases the key on the X display through XTest; X gives it to the window
 * under the pointer. A key the X keyboard map lacks is not sent (Xvfb's map has no F13-F24). */
#include <X11/Xlib.h>
#include <X11/keysym.h>
#include <X11/extensions/XTest.h>

#define KEYEVENTF_KEYUP 0x2

static Display *display;

static KeySym keysym_of(unsigned char vk)
{
    switch (vk) {
    case 0x0D: return XK_Return;
    case 0x12: return XK_Alt_L;
    case 0x2C: return XK_Print;
    case 0x25: return XK_Left;
    case 0x26: return XK_Up;
    case 0x27: return XK_Right;
    case 0x28: return XK_Down;
    }
    if (vk >= 0x70 && vk <= 0x87)
        return XK_F1 + (vk - 0x70);
    return NoSymbol;
}

void keybd_event(unsigned char vk, unsigned char scan, int flags, int extra)
{
    KeySym sym = keysym_of(vk);
    if (sym == NoSymbol) return;
    if (!display && !(display = XOpenDisplay(NULL))) return;
    KeyCode code = XKeysymToKeycode(display, sym);
    if (!code) return;
    XTestFakeKeyEvent(display, code, !(flags & KEYEVENTF_KEYUP), CurrentTime);
    XFlush(display);
}
