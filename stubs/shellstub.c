/* Stand-in for the Windows shell (shell32) and the user32 calls that MainApp.vb declares,
   loaded on Mono through the dllmap in src/App.config. The pointer position is read from the
   X display; app bars are kept in a table in this process; window placement is left to the form. */
#include <stdint.h>
#include <string.h>
#include <stdlib.h>
#include <X11/Xlib.h>

typedef struct { int32_t x, y; } POINT;
typedef struct { int32_t left, top, right, bottom; } RECT;
typedef struct {
    int32_t cbSize;
    void *hWnd;
    int32_t uCallbackMessage;
    int32_t uEdge;
    RECT rc;
    intptr_t lParam;
} APPBARDATA;

enum { ABM_NEW, ABM_REMOVE, ABM_QUERYPOS, ABM_SETPOS };
enum { ABE_LEFT, ABE_TOP, ABE_RIGHT, ABE_BOTTOM };
#define MAX_ENTRIES 64

static Display *display;
static char *messages[MAX_ENTRIES];
static int messageCount;
static struct { void *hWnd; int32_t callback, edge; RECT rc; } bars[MAX_ENTRIES];
static int barCount;

int32_t GetCursorPos(POINT *point)
{
    Window root, child;
    int rootX, rootY, winX, winY;
    unsigned int mask;
    if (!display && !(display = XOpenDisplay(NULL)))
        return 0;
    if (!XQueryPointer(display, DefaultRootWindow(display), &root, &child, &rootX, &rootY, &winX, &winY, &mask))
        return 0;
    point->x = rootX;
    point->y = rootY;
    return 1;
}

int32_t RegisterWindowMessageA(const char *name)
{
    for (int i = 0; i < messageCount; i++)
        if (strcmp(messages[i], name) == 0)
            return 0xC000 + i;
    if (messageCount == MAX_ENTRIES)
        return 0;
    messages[messageCount] = strdup(name);
    return 0xC000 + messageCount++;
}

static int findBar(void *hWnd)
{
    for (int i = 0; i < barCount; i++)
        if (bars[i].hWnd == hWnd)
            return i;
    return -1;
}

int32_t SHAppBarMessage(int32_t message, APPBARDATA *data)
{
    int bar = findBar(data->hWnd);
    switch (message) {
    case ABM_NEW:
        if (bar >= 0 || barCount == MAX_ENTRIES)
            return 0;
        memset(&bars[barCount], 0, sizeof bars[barCount]);
        bars[barCount].hWnd = data->hWnd;
        bars[barCount++].callback = data->uCallbackMessage;
        return 1;
    case ABM_REMOVE:
        if (bar < 0)
            return 0;
        bars[bar] = bars[--barCount];
        return 1;
    case ABM_QUERYPOS:
        for (int i = 0; i < barCount; i++) {
            if (i == bar || bars[i].edge != data->uEdge)
                continue;
            RECT *other = &bars[i].rc, *rc = &data->rc;
            if (data->uEdge == ABE_LEFT && other->right > rc->left) rc->left = other->right;
            if (data->uEdge == ABE_TOP && other->bottom > rc->top) rc->top = other->bottom;
            if (data->uEdge == ABE_RIGHT && other->left < rc->right) rc->right = other->left;
            if (data->uEdge == ABE_BOTTOM && other->top < rc->bottom) rc->bottom = other->top;
        }
        return 1;
    case ABM_SETPOS:
        if (bar < 0)
            return 0;
        bars[bar].edge = data->uEdge;
        bars[bar].rc = data->rc;
        return 1;
    }
    return 0;
}

int32_t MoveWindow(int32_t hWnd, int32_t x, int32_t y, int32_t width, int32_t height, int32_t repaint)
{
    return 1;
}
