/*
 * Stand-in for the Windows user32.dll and shell32.dll entry points that the client declares with
 * DllImport, for running under Mono on an X11 desktop. The build compiles this one file into ELF
 * shared objects named user32.dll and shell32.dll beside the exe, where Mono looks first.
 *
 * It answers as an X11 desktop does: there is no Shell_TrayWnd and no app bar, so FindWindow and
 * SHAppBarMessage find nothing and the buddy list falls back to the screen's working area. X11
 * window handles are not Win32 handles, so the window calls report that they did nothing;
 * SetWindowPos succeeds because WinForms has already applied TopMost itself.
 */
#include <stdint.h>
#include <string.h>

typedef struct { int32_t left, top, right, bottom; } RECT;

intptr_t FindWindow(const void *className, const void *windowName) { return 0; }
intptr_t FindWindowA(const void *className, const void *windowName) { return 0; }
intptr_t FindWindowW(const void *className, const void *windowName) { return 0; }

int32_t GetWindowRect(intptr_t window, RECT *rect)
{
    if (rect) memset(rect, 0, sizeof *rect);
    return 0;
}

int32_t SetForegroundWindow(intptr_t window) { return 0; }

int32_t ShowWindowAsync(intptr_t window, int32_t command) { return 0; }

int32_t SetWindowPos(intptr_t window, intptr_t insertAfter, int32_t x, int32_t y, int32_t cx, int32_t cy, uint32_t flags)
{
    return 1;
}

/* ABM_GETTASKBARPOS and every other message: no app bar, so 0 and rc left as it was. */
intptr_t SHAppBarMessage(int32_t message, void *data) { return 0; }
