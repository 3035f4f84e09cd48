/* Stand-in for Windows' user32.dll under Mono, built into the exe's folder as libuser32.so.
   It holds only the calls that Form1.vb declares; there is no Windows system menu or window
   manager behind them, so each call reports success and changes nothing. */
#include <stdint.h>

intptr_t GetSystemMenu(intptr_t hWnd, int32_t bRevert) { return hWnd; }

int32_t DeleteMenu(intptr_t hMenu, int32_t position, int32_t flags) { return 1; }

int32_t ShowWindow(intptr_t handle, int32_t nCmdShow) { return 1; }
