/* Stand-in for the Windows window API (user32.dll) under Mono. FindWindow looks among the top-level
   X11 windows of $DISPLAY (Xvfb here); X11 has no window classes, so only the title is matched. */
#include <stddef.h>
#include <string.h>
#include <X11/Xlib.h>

void *FindWindow(const char *className, const char *windowName) {
  Display *display;
  Window root, parent, *children = NULL, found = 0;
  unsigned int count = 0, i;
  char *title;
  if (windowName == NULL || (display = XOpenDisplay(NULL)) == NULL) return NULL;
  if (XQueryTree(display, DefaultRootWindow(display), &root, &parent, &children, &count)) {
    for (i = 0; i < count && !found; i++) {
      if (XFetchName(display, children[i], &title) && title) {
        if (strcmp(title, windowName) == 0) found = children[i];
        XFree(title);
      }
    }
    if (children) XFree(children);
  }
  XCloseDisplay(display);
  return (void *)found;
}
void *GetWindow(void *hWnd, unsigned int cmd) { return NULL; }
int SetForegroundWindow(void *hWnd) { return 0; }
int SetFocus(void *hWnd) { return 0; }
void GetClassName(void *hWnd, char *className, int maxCount) { if (className && maxCount > 0) className[0] = 0; }
void *SendMessage(void *hWnd, unsigned int msg, void *wParam, void *lParam) { return NULL; }
