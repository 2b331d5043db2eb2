/* Stand-in for Windows user32: GetForegroundWindow, the one function the project declares
 * from it, for Mono on Linux, built as libuser32.so. It answers the X window that has the
 * input focus on the display in $DISPLAY (Mono's WinForms windows are X windows), or 0 when
 * there is none, as Windows does when no window is in the foreground. */
#include <dlfcn.h>
#include <stddef.h>

int GetForegroundWindow(void)
{
    static void *x11, *display;
    static void *(*open_display)(const char *);
    static int (*get_focus)(void *, unsigned long *, int *);
    unsigned long w = 0;
    int revert;
    if (!x11 && (x11 = dlopen("libX11.so.6", RTLD_NOW | RTLD_LOCAL))) {
        open_display = (void *(*)(const char *))dlsym(x11, "XOpenDisplay");
        get_focus = (int (*)(void *, unsigned long *, int *))dlsym(x11, "XGetInputFocus");
        display = open_display && get_focus ? open_display(NULL) : NULL;
    }
    if (!display) return 0;
    get_focus(display, &w, &revert);
    return w > 1 ? (int)w : 0; /* None is 0, PointerRoot is 1 */
}
