/* Stand-in for the Windows window API (user32.dll) under Mono: no window exists here. */
#include <stddef.h>

void *FindWindow(const void *className, const void *windowName) { return NULL; }
void *GetWindow(void *hWnd, unsigned int cmd) { return NULL; }
int SetForegroundWindow(void *hWnd) { return 0; }
int SetFocus(void *hWnd) { return 0; }
void GetClassName(void *hWnd, char *className, int maxCount) { if (className && maxCount > 0) className[0] = 0; }
void *SendMessage(void *hWnd, unsigned int msg, void *wParam, void *lParam) { return NULL; }
