/*
 * Stand-in for Windows' user32.dll, for running DotNetWidgets under Mono on X11.
 *
 * It exports only the entry points the library declares (Tooltips, FlatComboBox's Win32 class
 * and Win32.vb), each doing its plain work on the X display: window handles are X window ids.
 * The native tooltip control, message hooks and popup menu windows are Windows' own and are
 * not rebuilt: their messages are accepted and answered with success, and hooks are kept but
 * never called.
 *
 * Build: gcc -shared -fPIC -o libuser32.so user32.c -lX11 -l:libgdiplus.so.0
 */
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <dlfcn.h>
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <sys/syscall.h>
#include <unistd.h>

typedef struct { int32_t left, top, right, bottom; } RECT;

/* libgdiplus: a Graphics on an X drawable, which Mono's Graphics.FromHdc accepts as an HDC. */
extern int GdipCreateFromXDrawable_linux(Drawable d, Display *dpy, void **graphics);
extern int GdipDeleteGraphics(void *graphics);

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static Display *display;
static int x_error;

static int trap_error(Display *d, XErrorEvent *e) { (void)d; (void)e; x_error = 1; return 0; }

/* Opens this library's own connection and traps X errors, so a handle that is not (or no
 * longer) a window makes the call fail instead of ending the process. */
static XErrorHandler begin(void)
{
    pthread_mutex_lock(&lock);
    if (display == NULL) display = XOpenDisplay(NULL);
    x_error = 0;
    return XSetErrorHandler(trap_error);
}

static int end(XErrorHandler previous)
{
    int ok;
    if (display != NULL) XSync(display, False);
    ok = display != NULL && !x_error;
    XSetErrorHandler(previous);
    pthread_mutex_unlock(&lock);
    return ok;
}

/* ---- device contexts ---- */

#define MAX_DCS 64
static void *dcs[MAX_DCS];

/* Mono's own connection (XplatUIX11.DisplayHandle, read once through Mono's embedding API). A
 * DC drawn on it lands after what Mono has painted so far, in order as on Windows; on this
 * library's connection it could arrive first and be painted over. */
static Display *mono;

static Display *mono_display(void)
{
    void *(*image_loaded)(const char *) = dlsym(RTLD_DEFAULT, "mono_image_loaded");
    void *(*class_from_name)(void *, const char *, const char *) = dlsym(RTLD_DEFAULT, "mono_class_from_name");
    void *(*field_from_name)(void *, const char *) = dlsym(RTLD_DEFAULT, "mono_class_get_field_from_name");
    void *(*class_vtable)(void *, void *) = dlsym(RTLD_DEFAULT, "mono_class_vtable");
    void *(*domain_get)(void) = dlsym(RTLD_DEFAULT, "mono_domain_get");
    void (*static_get_value)(void *, void *, void *) = dlsym(RTLD_DEFAULT, "mono_field_static_get_value");
    void *image, *klass = NULL, *field = NULL;
    if (image_loaded && class_from_name && field_from_name && class_vtable && domain_get && static_get_value) {
        image = image_loaded("System.Windows.Forms");
        if (image != NULL) klass = class_from_name(image, "System.Windows.Forms", "XplatUIX11");
        if (klass != NULL) field = field_from_name(klass, "DisplayHandle");
        if (field != NULL) static_get_value(class_vtable(domain_get(), klass), field, &mono);
    }
    return mono;
}

void *GetDC(Window hwnd)
{
    void *graphics = NULL;
    int i;
    XErrorHandler previous = begin();
    Display *target = mono != NULL ? mono : mono_display();
    if (target == NULL) target = display;
    if (target != NULL && GdipCreateFromXDrawable_linux(hwnd, target, &graphics) != 0) graphics = NULL;
    if (graphics != NULL) {
        for (i = 0; i < MAX_DCS && dcs[i] != NULL; i++) ;
        if (i < MAX_DCS) dcs[i] = graphics;
        else { GdipDeleteGraphics(graphics); graphics = NULL; }
    }
    end(previous);
    return graphics;
}

void *GetWindowDC(Window hwnd) { return GetDC(hwnd); }

int ReleaseDC(Window hwnd, void *hdc)
{
    int i, released = 0;
    XErrorHandler previous;
    (void)hwnd;
    previous = begin();
    for (i = 0; i < MAX_DCS; i++) {
        if (hdc != NULL && dcs[i] == hdc) {
            GdipDeleteGraphics(hdc);
            dcs[i] = NULL;
            released = 1;
        }
    }
    end(previous);
    return released;
}

/* ---- geometry ---- */

int GetClientRect(Window hwnd, RECT *rect)
{
    Window root;
    int x, y;
    unsigned int width = 0, height = 0, border, depth;
    XErrorHandler previous = begin();
    if (display != NULL) XGetGeometry(display, hwnd, &root, &x, &y, &width, &height, &border, &depth);
    if (!end(previous)) return 0;
    rect->left = 0;
    rect->top = 0;
    rect->right = (int32_t)width;
    rect->bottom = (int32_t)height;
    return 1;
}

int GetWindowRect(Window hwnd, RECT *rect)
{
    Window root, child;
    int x, y, screen_x = 0, screen_y = 0;
    unsigned int width = 0, height = 0, border, depth;
    XErrorHandler previous = begin();
    if (display != NULL && XGetGeometry(display, hwnd, &root, &x, &y, &width, &height, &border, &depth))
        XTranslateCoordinates(display, hwnd, root, 0, 0, &screen_x, &screen_y, &child);
    if (!end(previous)) return 0;
    rect->left = screen_x;
    rect->top = screen_y;
    rect->right = screen_x + (int32_t)width;
    rect->bottom = screen_y + (int32_t)height;
    return 1;
}

int PtInRect(const RECT *rect, int x, int y)
{
    return x >= rect->left && x < rect->right && y >= rect->top && y < rect->bottom;
}

/* GW_CHILD (5) gives the child at the top of the z-order; other commands give zero. */
Window GetWindow(Window hwnd, int command)
{
    Window root, parent, *children = NULL, found = 0;
    unsigned int count = 0;
    XErrorHandler previous = begin();
    if (display != NULL && command == 5 && XQueryTree(display, hwnd, &root, &parent, &children, &count) && count > 0)
        found = children[count - 1];
    if (children != NULL) XFree(children);
    if (!end(previous)) return 0;
    return found;
}

int SetWindowTextA(Window hwnd, const char *text)
{
    XErrorHandler previous = begin();
    if (display != NULL) XStoreName(display, hwnd, text != NULL ? text : "");
    return end(previous);
}

int GetClassNameA(Window hwnd, char *buffer, int size)
{
    XClassHint hint = { NULL, NULL };
    int length = 0;
    XErrorHandler previous = begin();
    if (size > 0) buffer[0] = '\0';
    if (display != NULL && XGetClassHint(display, hwnd, &hint) && hint.res_class != NULL && size > 0) {
        strncpy(buffer, hint.res_class, (size_t)size - 1);
        buffer[size - 1] = '\0';
        length = (int)strlen(buffer);
    }
    if (hint.res_name != NULL) XFree(hint.res_name);
    if (hint.res_class != NULL) XFree(hint.res_class);
    end(previous);
    return length;
}

/* ---- window longs: one value per window and index ---- */

struct window_long { Window hwnd; int index; int32_t value; struct window_long *next; };
static struct window_long *window_longs;

static struct window_long *find_long(Window hwnd, int index)
{
    struct window_long *entry;
    for (entry = window_longs; entry != NULL; entry = entry->next)
        if (entry->hwnd == hwnd && entry->index == index) return entry;
    return NULL;
}

int32_t GetWindowLongA(Window hwnd, int index)
{
    struct window_long *entry;
    int32_t value;
    pthread_mutex_lock(&lock);
    entry = find_long(hwnd, index);
    value = entry != NULL ? entry->value : 0;
    pthread_mutex_unlock(&lock);
    return value;
}

int32_t SetWindowLongA(Window hwnd, int index, int32_t value)
{
    struct window_long *entry;
    int32_t before = 0;
    pthread_mutex_lock(&lock);
    entry = find_long(hwnd, index);
    if (entry == NULL && (entry = calloc(1, sizeof *entry)) != NULL) {
        entry->hwnd = hwnd;
        entry->index = index;
        entry->next = window_longs;
        window_longs = entry;
    }
    if (entry != NULL) {
        before = entry->value;
        entry->value = value;
    }
    pthread_mutex_unlock(&lock);
    return before;
}

/* ---- the tooltip control's messages and window placement: accepted ---- */

intptr_t SendMessageA(Window hwnd, int message, intptr_t wparam, intptr_t lparam)
{
    (void)hwnd; (void)message; (void)wparam; (void)lparam;
    return 1;
}

int SetWindowPos(Window hwnd, intptr_t after, int x, int y, int cx, int cy, int flags)
{
    (void)hwnd; (void)after; (void)x; (void)y; (void)cx; (void)cy; (void)flags;
    return 1;
}

/* ---- hooks: kept, never called ---- */

struct hook { intptr_t handle; int kind; void *proc; int thread; struct hook *next; };
static struct hook *hooks;
static intptr_t last_hook;

intptr_t SetWindowsHookExA(int kind, void *proc, void *module, int thread)
{
    struct hook *entry = calloc(1, sizeof *entry);
    (void)module;
    if (entry == NULL) return 0;
    pthread_mutex_lock(&lock);
    entry->handle = ++last_hook;
    entry->kind = kind;
    entry->proc = proc;
    entry->thread = thread;
    entry->next = hooks;
    hooks = entry;
    pthread_mutex_unlock(&lock);
    return entry->handle;
}

int UnhookWindowsHookEx(intptr_t handle)
{
    struct hook **link, *entry;
    int found = 0;
    pthread_mutex_lock(&lock);
    for (link = &hooks; *link != NULL; link = &(*link)->next) {
        if ((*link)->handle == handle) {
            entry = *link;
            *link = entry->next;
            free(entry);
            found = 1;
            break;
        }
    }
    pthread_mutex_unlock(&lock);
    return found;
}

intptr_t CallNextHookEx(intptr_t handle, int code, intptr_t wparam, void *cwp)
{
    (void)handle; (void)code; (void)wparam; (void)cwp;
    return 0;
}

int GetWindowThreadProcessId(Window hwnd, int process)
{
    (void)hwnd; (void)process;
    return (int)syscall(SYS_gettid);
}
