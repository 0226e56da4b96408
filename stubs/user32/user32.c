/*
 * STAND-IN for the user32.dll calls of the viewer controls (005's ListViewEx, under ThumbnailEx).
 * Under Mono a control's window is an X11 window drawn by Mono's managed WinForms: it never has a
 * Win32 standard scroll bar (Mono's scroll bars are child controls) and no native message queue.
 * So GetScrollInfo answers as user32 does for a window without a standard scroll bar (FALSE, the
 * structure untouched), and SendMessageA reports the message as not handled (0).
 * Mono maps "user32" onto libuser32.so through <dllentry> lines of TorsaLio.dll.config.
 */
#define EXPORT __attribute__((visibility("default")))

EXPORT int GetScrollInfo(void *hwnd, int bar, void *info) { (void)hwnd; (void)bar; (void)info; return 0; }
EXPORT int SendMessageA(void *hwnd, int msg, int wparam, void *lparam) { (void)hwnd; (void)msg; (void)wparam; (void)lparam; return 0; }
