/* Stand-in for the Windows oleacc.dll (Active Accessibility) entry points this project calls:
 * not Windows. Under Mono (Linux) no window exists, so no window has an accessible object:
 * the calls fail as they do for a window that is not there, and hand back no object.
 * Built by build.sh into liboleacc.so, which Mono finds for "oleacc.dll". */
#include <stdint.h>
#include <stddef.h>

#define E_INVALIDARG ((int32_t)0x80070057)
#define E_FAIL ((int32_t)0x80004005)

int32_t AccessibleObjectFromWindow(intptr_t hwnd, uint32_t id, const void *riid, void **object)
{
    (void)hwnd; (void)id; (void)riid;
    if (object != NULL) *object = NULL;
    return E_FAIL;
}

int32_t AccessibleChildren(void *container, int32_t start, int32_t count, void *children, int32_t *obtained)
{
    (void)container; (void)start; (void)count; (void)children;
    if (obtained != NULL) *obtained = 0;
    return E_INVALIDARG;
}

int32_t WindowFromAccessibleObject(void *accessible, void *hwnd)
{
    (void)accessible; (void)hwnd;
    return E_INVALIDARG;
}

/* Role and state texts name parts of accessible objects; there are none here, so the text is
 * empty (length 0). */
static int64_t empty_text(void *buffer, uint32_t size, int wide)
{
    if (buffer != NULL && size > 0) {
        if (wide) *(uint16_t *)buffer = 0;
        else *(char *)buffer = 0;
    }
    return 0;
}
int64_t GetRoleText(uint32_t role, void *text, uint32_t size) { (void)role; return empty_text(text, size, 0); }
int64_t GetRoleTextA(uint32_t role, void *text, uint32_t size) { (void)role; return empty_text(text, size, 0); }
int64_t GetRoleTextW(uint32_t role, void *text, uint32_t size) { (void)role; return empty_text(text, size, 1); }
int64_t GetStateText(uint32_t state, void *text, uint32_t size) { (void)state; return empty_text(text, size, 0); }
int64_t GetStateTextA(uint32_t state, void *text, uint32_t size) { (void)state; return empty_text(text, size, 0); }
int64_t GetStateTextW(uint32_t state, void *text, uint32_t size) { (void)state; return empty_text(text, size, 1); }
