/* Stand-in for the two user32 calls that Form1 declares, RegisterHotKey and UnregisterHotKey, on Linux under X.
   A registered number-pad key is grabbed on the X root window through a connection of this library's own; a
   thread of its own sends each press to the registering form's window as WM_HOTKEY with wParam = id, as an X
   ClientMessage that Mono's Windows Forms hands to that form's WndProc.
   Built by src/WindowsApplication1.vbproj into libuser32.so beside the program, where Mono looks for "user32". */
#include <X11/Xlib.h>
#include <X11/keysym.h>
#include <pthread.h>
#include <poll.h>

#define WM_HOTKEY 0x312
#define VK_NUMPAD0 0x60

static Display *dpy;
static Atom post_message;
static int failed;
static int (*other_handler)(Display *, XErrorEvent *);
static struct { long hwnd; int id; } hotkeys[10]; /* by vk - VK_NUMPAD0 */

static int on_error(Display *d, XErrorEvent *e)
{
    if (d != dpy)
        return other_handler(d, e);
    failed = 1; /* any error of this connection; after a grab's XSync, another client holds the key */
    return 0;
}

static KeyCode keycode(int vk)
{
    return XKeysymToKeycode(dpy, XK_KP_0 + vk - VK_NUMPAD0);
}

static void *deliver(void *unused)
{
    struct pollfd connection = { ConnectionNumber(dpy), POLLIN };
    XEvent e;
    for (;;) {
        /* Xlib is used under the display lock alone, so that a grab's error reaches the XSync that waits for it */
        poll(&connection, 1, 100);
        XLockDisplay(dpy);
        while (XPending(dpy)) {
            XNextEvent(dpy, &e);
            for (int i = 0; i < 10; i++)
                if (e.type == KeyPress && hotkeys[i].hwnd && e.xkey.keycode == keycode(VK_NUMPAD0 + i)) {
                    XEvent m = { .xclient = { .type = ClientMessage, .window = hotkeys[i].hwnd, .format = 32,
                        .message_type = post_message, .data.l = { hotkeys[i].hwnd, WM_HOTKEY, hotkeys[i].id, 0 } } };
                    XSendEvent(dpy, hotkeys[i].hwnd, False, 0, &m);
                }
        }
        XUnlockDisplay(dpy);
    }
    return unused;
}

int RegisterHotKey(long hwnd, int id, int modifiers, int vk)
{
    pthread_t thread;
    if (vk < VK_NUMPAD0 || vk > VK_NUMPAD0 + 9 || hotkeys[vk - VK_NUMPAD0].hwnd)
        return 0;
    if (!dpy) {
        XInitThreads();
        if (!(dpy = XOpenDisplay(NULL)))
            return 0;
        post_message = XInternAtom(dpy, "_SWF_PostMessageAtom", False);
        other_handler = XSetErrorHandler(on_error);
        pthread_create(&thread, NULL, deliver, NULL);
    }
    XLockDisplay(dpy);
    failed = 0;
    XGrabKey(dpy, keycode(vk), AnyModifier, DefaultRootWindow(dpy), False, GrabModeAsync, GrabModeAsync);
    XSync(dpy, False);
    if (!failed) {
        hotkeys[vk - VK_NUMPAD0].hwnd = hwnd;
        hotkeys[vk - VK_NUMPAD0].id = id;
    }
    XUnlockDisplay(dpy);
    return !failed;
}

void UnregisterHotKey(long hwnd, int id)
{
    XLockDisplay(dpy);
    for (int i = 0; i < 10; i++)
        if (hotkeys[i].hwnd == hwnd && hotkeys[i].id == id) {
            hotkeys[i].hwnd = 0;
            XUngrabKey(dpy, keycode(VK_NUMPAD0 + i), AnyModifier, DefaultRootWindow(dpy));
        }
    XSync(dpy, False);
    XUnlockDisplay(dpy);
}
