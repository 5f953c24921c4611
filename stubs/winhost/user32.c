/* Stand-in for the Windows user32/gdi32 calls that Form1 makes (GetForegroundWindow,
 * GetWindowTextLength, GetWindowTextW, GetWindowRect, SetWindowPos, GetWindowDC, ReleaseDC,
 * GetPixel), done over Xlib on the display named by DISPLAY. A window handle is an X window
 * id; a device context is the handle of its window. Mono maps user32 and gdi32 to this
 * library through the dllmap entries of the exe's .config. */
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <stdint.h>

typedef struct { int32_t left, top, right, bottom; } RECT;

static Display *dpy;
static int (*previous_handler)(Display *, XErrorEvent *);
static int failed;

static int note_error(Display *d, XErrorEvent *e) { (void)d; (void)e; failed = 1; return 0; }

/* Opens the display once and catches X errors (a window that is gone) for this call only. */
static Display *begin(void) {
    if (!dpy) dpy = XOpenDisplay(NULL);
    if (dpy) { failed = 0; previous_handler = XSetErrorHandler(note_error); }
    return dpy;
}

static int end(void) {
    XSync(dpy, False);
    XSetErrorHandler(previous_handler);
    return !failed;
}

static Window top_level(Window w) {
    Window root, parent, *children;
    unsigned int n;
    while (w && XQueryTree(dpy, w, &root, &parent, &children, &n)) {
        if (children) XFree(children);
        if (parent == root) return w;
        w = parent;
    }
    return 0;
}

/* The outer top-left corner of a window in screen coordinates, and its outer size. */
static int outer_rect(Window w, int *x, int *y, int *width, int *height) {
    XWindowAttributes a;
    Window child;
    if (!w || !XGetWindowAttributes(dpy, w, &a)) return 0;
    if (!XTranslateCoordinates(dpy, w, a.root, 0, 0, x, y, &child)) return 0;
    *x -= a.border_width;
    *y -= a.border_width;
    *width = a.width + 2 * a.border_width;
    *height = a.height + 2 * a.border_width;
    return 1;
}

/* The top-level window that holds the keyboard focus; where focus follows the pointer, the
 * top-level window under the pointer. */
void *GetForegroundWindow(void) {
    Window focus, root, child, result = 0;
    int revert, rx, ry, wx, wy;
    unsigned int mask;
    if (!begin()) return 0;
    XGetInputFocus(dpy, &focus, &revert);
    if (focus == PointerRoot) {
        if (XQueryPointer(dpy, DefaultRootWindow(dpy), &root, &child, &rx, &ry, &wx, &wy, &mask))
            result = child;
    } else if (focus != None) {
        result = top_level(focus);
    }
    return end() ? (void *)result : 0;
}

/* The title as UTF-8: _NET_WM_NAME where set, else WM_NAME. The caller frees it. */
static unsigned char *title(Window w) {
    Atom type, utf8 = XInternAtom(dpy, "UTF8_STRING", False);
    int format;
    unsigned long count, after;
    unsigned char *text = NULL;
    char *name = NULL;
    if (!w) return NULL;
    if (XGetWindowProperty(dpy, w, XInternAtom(dpy, "_NET_WM_NAME", False), 0, 4096, False, utf8,
                           &type, &format, &count, &after, &text) == Success && text && type == utf8)
        return text;
    if (text) XFree(text);
    if (XFetchName(dpy, w, &name) && name) return (unsigned char *)name;
    return NULL;
}

/* Decodes UTF-8 into UTF-16 units; writes at most max units where out is given. */
static int utf16(const unsigned char *s, uint16_t *out, int max) {
    int n = 0;
    while (*s) {
        uint32_t c = *s++;
        int more = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
        if (more) c &= 0x3F >> more;
        for (; more && (*s & 0xC0) == 0x80; more--) c = (c << 6) | (*s++ & 0x3F);
        if (c >= 0x10000) {
            if (out && n + 1 < max) { out[n] = 0xD800 | ((c - 0x10000) >> 10); out[n + 1] = 0xDC00 | (c & 0x3FF); }
            else if (out) break;
            n += 2;
        } else {
            if (out && n >= max) break;
            if (out) out[n] = (uint16_t)c;
            n++;
        }
    }
    return n;
}

int GetWindowTextLength(void *hwnd) {
    unsigned char *text;
    int n = 0;
    if (!hwnd || !begin()) return 0;
    text = title((Window)hwnd);
    if (text) { n = utf16(text, NULL, 0); XFree(text); }
    end();
    return n;
}

int GetWindowTextW(void *hwnd, uint16_t *buffer, int max) {
    unsigned char *text;
    int n = 0;
    if (!buffer || max <= 0) return 0;
    buffer[0] = 0;
    if (!hwnd || !begin()) return 0;
    text = title((Window)hwnd);
    if (text) { n = utf16(text, buffer, max - 1); buffer[n] = 0; XFree(text); }
    end();
    return n;
}

int GetWindowRect(void *hwnd, RECT *rect) {
    int x, y, w, h, ok;
    if (!hwnd || !begin()) return 0;
    ok = outer_rect((Window)hwnd, &x, &y, &w, &h);
    if (end() && ok) {
        rect->left = x; rect->top = y; rect->right = x + w; rect->bottom = y + h;
        return 1;
    }
    return 0;
}

/* Moves and resizes; with no window manager the outer size is the window's size. */
int SetWindowPos(void *hwnd, void *after, int x, int y, int cx, int cy, unsigned int flags) {
    XWindowAttributes a;
    (void)after; (void)flags;
    if (!hwnd || !begin()) return 0;
    if (XGetWindowAttributes(dpy, (Window)hwnd, &a))
        XMoveResizeWindow(dpy, (Window)hwnd, x, y, cx - 2 * a.border_width, cy - 2 * a.border_width);
    return end();
}

void *GetWindowDC(void *hwnd) { return hwnd; }

int ReleaseDC(void *hwnd, void *hdc) { (void)hwnd; return hdc != 0; }

static int shift_of(unsigned long mask) {
    int s = 0;
    while (mask && !(mask & 1)) { mask >>= 1; s++; }
    return s;
}

/* The screen's pixel at window coordinates counted from the window's outer top-left corner,
 * as a COLORREF (red in the low byte); -1 (CLR_INVALID) where it cannot be read. */
int GetPixel(void *hdc, int x, int y) {
    int wx, wy, w, h, result = -1;
    XImage *image = NULL;
    if (!hdc || !begin()) return -1;
    if (outer_rect((Window)hdc, &wx, &wy, &w, &h)) {
        Screen *s = DefaultScreenOfDisplay(dpy);
        wx += x;
        wy += y;
        if (wx >= 0 && wy >= 0 && wx < WidthOfScreen(s) && wy < HeightOfScreen(s))
            image = XGetImage(dpy, RootWindowOfScreen(s), wx, wy, 1, 1, AllPlanes, ZPixmap);
    }
    if (end() && image) {
        unsigned long p = XGetPixel(image, 0, 0);
        int r = (p & image->red_mask) >> shift_of(image->red_mask);
        int g = (p & image->green_mask) >> shift_of(image->green_mask);
        int b = (p & image->blue_mask) >> shift_of(image->blue_mask);
        result = r | (g << 8) | (b << 16);
    }
    if (image) XDestroyImage(image);
    return result;
}
