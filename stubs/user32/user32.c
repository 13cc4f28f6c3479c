/* Stand-in for Windows' user32.dll: the four functions that EternalWeb calls.
   The desktop is the text file named by USER32_WINDOWS, one line a window:
   handle <TAB> parent handle (0: top level) <TAB> class name <TAB> window text.
   The first line is the window in front. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

typedef struct { int hwnd, parent; char cls[256], text[1024]; } Window;
static Window windows[256];

static int load(void) {
    const char *path = getenv("USER32_WINDOWS");
    FILE *f = path ? fopen(path, "r") : NULL;
    char line[1400];
    int n = 0;
    if (!f) return 0;
    while (n < 256 && fgets(line, sizeof line, f)) {
        Window *w = &windows[n];
        w->text[0] = 0;
        if (sscanf(line, "%d\t%d\t%255[^\t\r\n]\t%1023[^\r\n]", &w->hwnd, &w->parent, w->cls, w->text) >= 3) n++;
    }
    fclose(f);
    return n;
}

static Window *find(int hwnd) {
    int i, n = load();
    for (i = 0; i < n; i++) if (windows[i].hwnd == hwnd) return &windows[i];
    return NULL;
}

static int copy(const char *s, char *buf, int max) {
    int len = strlen(s);
    if (max <= 0) return 0;
    if (len > max - 1) len = max - 1;
    memcpy(buf, s, len);
    buf[len] = 0;
    return len;
}

int GetForegroundWindow(void) { return load() ? windows[0].hwnd : 0; }

int GetClassNameA(int hwnd, char *buf, int max) {
    Window *w = find(hwnd);
    return w ? copy(w->cls, buf, max) : 0;
}

int FindWindowExA(int parent, int after, const char *cls, const char *text) {
    int i = 0, n = load();
    if (after) {
        while (i < n && windows[i].hwnd != after) i++;
        i++;
    }
    for (; i < n; i++)
        if (windows[i].parent == parent && strcmp(windows[i].cls, cls) == 0 && (!text || strcmp(windows[i].text, text) == 0))
            return windows[i].hwnd;
    return 0;
}

int SendMessageA(int hwnd, int msg, int wparam, char *lparam) {
    Window *w = msg == 0xD ? find(hwnd) : NULL; /* WM_GETTEXT */
    return w ? copy(w->text, lparam, wparam) : 0;
}
