/* Stand-in for Windows' user32.dll under Mono, built into the exe's folder as libuser32.so.
   It holds only the calls that Form1.vb declares; there is no Windows system menu or window
   manager behind them, so each call reports success and changes nothing. */
#include <stdint.h>

int64_t GetSystemMenu(int64_t hWnd, int64_t bRevert) { return hWnd; }

int64_t DeleteMenu(int64_t hMenu, int64_t position, int64_t flags) { return 1; }

int32_t ShowWindow(intptr_t handle, int32_t nCmdShow) { return 1; }
