/*
 * Stand-in for the user32 call of Sync Time on Startup (this machine has no Windows). The
 * window is the terminal that GetConsoleWindow opened; minimizing sends it xterm's iconify
 * sequence.
 */
#include <stdint.h>
#include <unistd.h>

int ShowWindow(void *window, int command)
{
    int fd = (int)(intptr_t)window - 1;
    /* 2, 6 and 7 are SW_SHOWMINIMIZED, SW_MINIMIZE and SW_SHOWMINNOACTIVE. */
    if (fd < 0 || (command != 2 && command != 6 && command != 7)) return 0;
    return write(fd, "\033[2t", 4) == 4;
}
