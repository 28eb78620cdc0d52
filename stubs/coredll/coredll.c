/*
 * Stand-in for coredll.dll, the Windows CE system library that the project
 * P/Invokes. The device OS can't be had here, so this small native library
 * (libcoredll.so, mapped to coredll.dll with Mono's dllmap) does the work of
 * each called entry point on Linux: the key events go to the X server (XTest).
 * Each part that declares coredll entry points adds them below in its own section.
 */
#include <X11/Xlib.h>
#include <X11/keysym.h>
#include <X11/extensions/XTest.h>

/* ---- keyboard (005 Utilities: KeyEvents / NativeMethods) ---- */

#define KEYEVENTF_KEYUP 0x0002

static Display *display;

/* Windows virtual-key code to X keysym; 0 when there is none. */
static KeySym vk_to_keysym(unsigned char vk)
{
    if (vk >= 'A' && vk <= 'Z') return XK_a + (vk - 'A');
    if (vk >= '0' && vk <= '9') return XK_0 + (vk - '0');
    if (vk >= 0x60 && vk <= 0x69) return XK_KP_0 + (vk - 0x60);   /* VK_NUMPAD0..9 */
    if (vk >= 0x70 && vk <= 0x87) return XK_F1 + (vk - 0x70);     /* VK_F1..F24 */
    switch (vk) {
    case 0x08: return XK_BackSpace;
    case 0x09: return XK_Tab;
    case 0x0D: return XK_Return;
    case 0x10: return XK_Shift_L;
    case 0x11: return XK_Control_L;
    case 0x12: return XK_Alt_L;
    case 0x1B: return XK_Escape;
    case 0x20: return XK_space;
    case 0x21: return XK_Prior;
    case 0x22: return XK_Next;
    case 0x23: return XK_End;
    case 0x24: return XK_Home;
    case 0x25: return XK_Left;
    case 0x26: return XK_Up;
    case 0x27: return XK_Right;
    case 0x28: return XK_Down;
    case 0x2D: return XK_Insert;
    case 0x2E: return XK_Delete;
    case 0x6A: return XK_KP_Multiply;
    case 0x6B: return XK_KP_Add;
    case 0x6D: return XK_KP_Subtract;
    case 0x6E: return XK_KP_Decimal;
    case 0x6F: return XK_KP_Divide;
    case 0xBA: return XK_semicolon;
    case 0xBB: return XK_equal;
    case 0xBC: return XK_comma;
    case 0xBD: return XK_minus;
    case 0xBE: return XK_period;
    case 0xBF: return XK_slash;
    case 0xC0: return XK_grave;
    case 0xDB: return XK_bracketleft;
    case 0xDC: return XK_backslash;
    case 0xDD: return XK_bracketright;
    case 0xDE: return XK_apostrophe;
    }
    return 0;
}

/* Windows sends keys to the foreground window. With no window manager, X sends
   them to the window under the pointer; so, when nothing holds the X focus,
   give it to the topmost mapped top-level window. */
static void focus_foreground_window(void)
{
    Window focus, root, parent, *children = NULL;
    unsigned int count, i;
    int revert;
    XWindowAttributes attributes;

    XGetInputFocus(display, &focus, &revert);
    if (focus != PointerRoot && focus != None) return;
    if (!XQueryTree(display, DefaultRootWindow(display), &root, &parent, &children, &count)) return;
    for (i = count; i-- > 0;) {
        if (XGetWindowAttributes(display, children[i], &attributes) && attributes.map_state == IsViewable) {
            XSetInputFocus(display, children[i], RevertToPointerRoot, CurrentTime);
            break;
        }
    }
    if (children) XFree(children);
}

void keybd_event(unsigned char bVk, unsigned char bScan, int dwFlags, int dwExtraInfo)
{
    KeySym keysym = vk_to_keysym(bVk);
    KeyCode keycode;

    (void)bScan;
    (void)dwExtraInfo;
    if (display == NULL) display = XOpenDisplay(NULL);
    if (display == NULL || keysym == 0) return;
    keycode = XKeysymToKeycode(display, keysym);
    if (keycode == 0) return;
    focus_foreground_window();
    XTestFakeKeyEvent(display, keycode, (dwFlags & KEYEVENTF_KEYUP) ? False : True, CurrentTime);
    XFlush(display);
}

/* ---- further coredll entry points (004 Platform, 001 Comms) go below ---- */

/* ---- 004 Platform: W32API ---- */

#include <fcntl.h>
#include <stdint.h>
#include <unistd.h>

/* Keyboard settings are read by the X server, not from the registry: nothing to reload. */
int NotifyWinUserSystem(unsigned int uEvent)
{
    (void)uEvent;
    return 1;
}

/* The file calls (GPIO driver of 001 Comms; only reached on Windows CE) on POSIX files.
   A handle is the file descriptor; errors leave errno for GetLastWin32Error. */
intptr_t CreateFile(const uint16_t *pszName, unsigned int dwAccess, unsigned int dwShare, void *pSecurity,
                    unsigned int dwCreation, unsigned int dwFlags, void *hTemplate)
{
    static const int creation[] = { 0, O_CREAT | O_EXCL, O_CREAT | O_TRUNC, 0, O_CREAT, O_TRUNC };
    char name[4096];
    int i, flags;

    (void)dwShare; (void)pSecurity; (void)dwFlags; (void)hTemplate;
    for (i = 0; pszName[i] != 0 && i < (int)sizeof(name) - 1; i++) name[i] = (char)pszName[i];
    name[i] = 0;
    flags = (dwAccess & 0xC0000000u) == 0xC0000000u ? O_RDWR : (dwAccess & 0x40000000u) ? O_WRONLY : O_RDONLY;
    if (dwCreation <= 5) flags |= creation[dwCreation];
    return open(name, flags, 0666);
}

int SetFilePointer(intptr_t hFile, int lDistance, int *plDistanceHigh, unsigned int dwMoveMethod)
{
    (void)plDistanceHigh;
    return (int)lseek((int)hFile, lDistance, (int)dwMoveMethod);   /* FILE_BEGIN/CURRENT/END = SEEK_SET/CUR/END */
}

int WriteFile(intptr_t hFile, const void *pBuffer, unsigned int nBytes, int *pnWritten, void *pOverlapped)
{
    ssize_t n = write((int)hFile, pBuffer, nBytes);

    (void)pOverlapped;
    *pnWritten = n < 0 ? 0 : (int)n;
    return n >= 0;
}

int CloseHandle(intptr_t hFile)
{
    return close((int)hFile) == 0;
}
