/* Stand-in for Windows' user32.dll, which this machine lacks. Built as libuser32.so beside
   FPSCWindowedMode.exe, where Mono looks for it. It embeds and focuses nothing: it keeps the
   window state that the calls give it and answers from that state. */
#include <stdint.h>

#define MAX_WINDOWS 64

static intptr_t children[MAX_WINDOWS], parents[MAX_WINDOWS];
static int windows;
static intptr_t foreground;

int32_t SetParent(intptr_t child, intptr_t parent)
{
    int i;
    intptr_t old;

    for (i = 0; i < windows && children[i] != child; i++)
        ;
    if (i == windows) {
        if (windows == MAX_WINDOWS)
            return 0;
        children[windows++] = child;
    }
    old = parents[i];
    parents[i] = parent;
    return (int32_t)old;
}

int32_t SendMessage(intptr_t window, int32_t message, int32_t wparam, int32_t lparam)
{
    return 0;
}

intptr_t GetForegroundWindow(void)
{
    return foreground;
}

int32_t SetForegroundWindow(intptr_t window)
{
    foreground = window;
    return 1;
}

/* Mono's GetHicon makes a GDI+ image, not a user32 icon: this stand-in leaves it alone. */
int32_t DestroyIcon(intptr_t icon)
{
    return 1;
}
