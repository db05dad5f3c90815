/*
 * Stand-in for Windows' user32, built into libuser32.so so that Mono finds it before its own
 * support library. It takes the four calls that GalneVia declares: there is no window menu and no
 * native progress bar under Mono, so the menu calls only report success and the progress bar
 * message is taken without effect. VB's Long is 64 bits, hence int64_t throughout.
 */
#include <stdint.h>

/* The window handle doubles as the handle of its window menu: never zero for a real window. */
int64_t GetSystemMenu(int64_t hwnd, int64_t bRevert)
{
    return bRevert ? 0 : hwnd;
}

int64_t DeleteMenu(int64_t hMenu, int64_t nPosition, int64_t wFlags)
{
    return hMenu != 0;
}

int64_t DrawMenuBar(int64_t hwnd)
{
    return hwnd != 0;
}

int64_t SendMessageA(int64_t hwnd, int64_t wMsg, int64_t wParam, int64_t lParam)
{
    return 0;
}
