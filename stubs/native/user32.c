/* Stand-in for the Windows user32.dll entry points this project calls: not Windows.
 * Under Mono (Linux) there are no Windows windows: this answers as a desktop holding no
 * window of the kinds the components look for (no Office dialog, no Office main window).
 * Built by build.sh into libuser32.so, which Mono finds for "user32.dll". Each entry point is
 * exported under its plain name and its A/W names (Declare Auto / CharSet.Auto may ask for either). */
#include <stdint.h>
#include <stddef.h>

typedef void *HWND;
typedef int BOOL;

/* The desktop is the only window there is. */
#define DESKTOP ((HWND)(intptr_t)0x10010)

#define NAMES(ret, name, params, body) \
    ret name params body \
    ret name##A params body \
    ret name##W params body

HWND GetDesktopWindow(void) { return DESKTOP; }
HWND GetForegroundWindow(void) { return NULL; }

/* No top-level or child window matches a class or a title. */
NAMES(HWND, FindWindow, (const void *cls, const void *title), { (void)cls; (void)title; return NULL; })
NAMES(HWND, FindWindowEx, (HWND parent, HWND after, const void *cls, const void *title), { (void)parent; (void)after; (void)cls; (void)title; return NULL; })

/* The desktop has no parent, owner, sibling or child. */
intptr_t GetParent(HWND hwnd) { (void)hwnd; return 0; }
HWND GetWindow(HWND hwnd, unsigned cmd) { (void)hwnd; (void)cmd; return NULL; }
NAMES(intptr_t, GetWindowLong, (HWND hwnd, int index), { (void)hwnd; (void)index; return 0; })
NAMES(intptr_t, GetWindowLongPtr, (HWND hwnd, int index), { (void)hwnd; (void)index; return 0; })

/* Enumerations find nothing to call back for. */
typedef BOOL (*WNDENUMPROC)(HWND, intptr_t);
BOOL EnumWindows(WNDENUMPROC proc, intptr_t lparam) { (void)proc; (void)lparam; return 1; }
BOOL EnumChildWindows(HWND parent, WNDENUMPROC proc, intptr_t lparam) { (void)parent; (void)proc; (void)lparam; return 1; }

/* Texts and class names: the desktop's are empty. The buffer gets an empty string. */
static int empty_text(void *buffer, int size, int wide)
{
    if (buffer != NULL && size > 0) {
        if (wide) *(uint16_t *)buffer = 0;
        else *(char *)buffer = 0;
    }
    return 0;
}
int GetWindowText(HWND hwnd, void *text, int size) { (void)hwnd; return empty_text(text, size, 0); }
int GetWindowTextA(HWND hwnd, void *text, int size) { (void)hwnd; return empty_text(text, size, 0); }
int GetWindowTextW(HWND hwnd, void *text, int size) { (void)hwnd; return empty_text(text, size, 1); }
NAMES(int, GetWindowTextLength, (HWND hwnd), { (void)hwnd; return 0; })
int GetClassName(HWND hwnd, void *name, int size) { (void)hwnd; return empty_text(name, size, 0); }
int GetClassNameA(HWND hwnd, void *name, int size) { (void)hwnd; return empty_text(name, size, 0); }
int GetClassNameW(HWND hwnd, void *name, int size) { (void)hwnd; return empty_text(name, size, 1); }

BOOL IsWindowVisible(HWND hwnd) { return hwnd == DESKTOP; }

/* A message to a window that does not exist is not delivered. */
NAMES(intptr_t, SendMessage, (HWND hwnd, unsigned msg, intptr_t wparam, intptr_t lparam), { (void)hwnd; (void)msg; (void)wparam; (void)lparam; return 0; })
NAMES(BOOL, PostMessage, (HWND hwnd, unsigned msg, intptr_t wparam, intptr_t lparam), { (void)hwnd; (void)msg; (void)wparam; (void)lparam; return 0; })
NAMES(intptr_t, SendMessageTimeout, (HWND hwnd, unsigned msg, intptr_t wparam, intptr_t lparam, unsigned flags, unsigned timeout, uintptr_t *result),
      { (void)hwnd; (void)msg; (void)wparam; (void)lparam; (void)flags; (void)timeout; if (result != NULL) *result = 0; return 0; })

/* No such window to bring forward or show. */
BOOL SetForegroundWindow(HWND hwnd) { (void)hwnd; return 0; }
BOOL ShowWindow(HWND hwnd, int show) { (void)hwnd; (void)show; return 0; }
