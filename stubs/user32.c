/*
 * Stand-in for Windows' user32, built into libuser32.so so that Mono finds it before its own
 * support library. It takes the four calls that GalneVia declares: there is no window menu and no
 * native progress bar under Mono, so the menu calls only report success and the progress bar
 * message is taken without effect. Handles, WPARAM, LPARAM and LRESULT are pointer-sized, the
 * other arguments 32 bits, as in Windows.
 */
#include <stdint.h>

/* The window handle doubles as the handle of its window menu: never zero for a real window. */
void *GetSystemMenu(void *hwnd, int32_t bRevert)
{
    return bRevert ? 0 : hwnd;
}

int32_t DeleteMenu(void *hMenu, uint32_t nPosition, uint32_t wFlags)
{
    return hMenu != 0;
}

int32_t DrawMenuBar(void *hwnd)
{
    return hwnd != 0;
}

intptr_t SendMessageA(void *hwnd, uint32_t wMsg, uintptr_t wParam, intptr_t lParam)
{
    return 0;
}
