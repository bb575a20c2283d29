/* Stand-in for the Windows user32.dll calls of the tools (SetParent, GetWindowRect), as the native
   library libuser32.so that Mono loads for Declare ... Lib "user32". GetWindowRect reads the window's
   place on the X display (window handles under Mono's Windows Forms are X windows); SetParent keeps
   the parent a window was given and returns the one it had before (0 = none). */
#include <X11/Xlib.h>

typedef struct { int left, top, right, bottom; } RECT;

static Display *display;
static int x_error;
static int parents_child[256], parents_parent[256], parents_count;

static int on_x_error(Display *d, XErrorEvent *e) { (void)d; x_error = e->error_code; return 0; }

int SetParent(int child, int parent)
{
    int i, previous = 0;
    for (i = 0; i < parents_count && parents_child[i] != child; i++) ;
    if (i < parents_count) previous = parents_parent[i];
    else if (parents_count < 256) parents_child[parents_count++] = child;
    else return 0;
    parents_parent[i] = parent;
    return previous;
}

int GetWindowRect(int hwnd, RECT *rect)
{
    XWindowAttributes a;
    Window child;
    int x = 0, y = 0, ok;
    int (*old_handler)(Display *, XErrorEvent *);
    if (hwnd == 0 || rect == 0) return 0;
    if (display == 0) display = XOpenDisplay(0);
    if (display == 0) return 0;
    old_handler = XSetErrorHandler(on_x_error);
    x_error = 0;
    ok = XGetWindowAttributes(display, (Window)hwnd, &a)
         && XTranslateCoordinates(display, (Window)hwnd, a.root, 0, 0, &x, &y, &child);
    XSync(display, False);
    XSetErrorHandler(old_handler);
    if (!ok || x_error) return 0;
    rect->left = x; rect->top = y; rect->right = x + a.width; rect->bottom = y + a.height;
    return 1;
}
