/*
 * Stand-in for the kernel32 calls of Sync Time on Startup (this machine has no Windows).
 * Console handles are file descriptors plus one; a console is a terminal. SetSystemTime never
 * touches this machine's clock: it moves the clock that libfaketime fakes for the program, by
 * writing the new offset into the file that FAKETIME_TIMESTAMP_FILE names.
 */
#include <dirent.h>
#include <errno.h>
#include <fcntl.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/syscall.h>
#include <time.h>
#include <unistd.h>

typedef struct { uint16_t year, month, day_of_week, day, hour, minute, second, milliseconds; } SYSTEMTIME;

void *GetStdHandle(int handle)
{
    /* -10 standard input, -11 standard output, -12 standard error. */
    if (handle > -10 || handle < -12) return NULL;
    return (void *)(intptr_t)(-10 - handle + 1);
}

int GetConsoleMode(void *console, uint32_t *mode)
{
    if (!isatty((int)(intptr_t)console - 1)) { errno = ENOTTY; return 0; }
    *mode = 3;
    return 1;
}

int SetConsoleMode(void *console, uint32_t mode)
{
    (void)mode;
    if (!isatty((int)(intptr_t)console - 1)) { errno = ENOTTY; return 0; }
    return 1;
}

void *GetConsoleWindow(void)
{
    int fd = open("/dev/tty", O_WRONLY | O_NOCTTY);
    return fd < 0 ? NULL : (void *)(intptr_t)(fd + 1);
}

/* The terminal of a process: field 7 of /proc/PID/stat, 0 for none. */
static long terminal_of(const char *pid)
{
    char path[64], line[1024];
    snprintf(path, sizeof path, "/proc/%s/stat", pid);
    FILE *file = fopen(path, "r");
    if (!file) return 0;
    long tty = 0;
    if (fgets(line, sizeof line, file)) {
        char *rest = strrchr(line, ')');
        if (rest) sscanf(rest + 2, "%*c %*d %*d %*d %ld", &tty);
    }
    fclose(file);
    return tty;
}

/* Lists the processes attached to this process's terminal; 0 when it has none. */
uint32_t GetConsoleProcessList(uint32_t *processes, uint32_t count)
{
    long own = terminal_of("self");
    if (own == 0) { errno = ENOTTY; return 0; }
    DIR *proc = opendir("/proc");
    if (!proc) return 0;
    uint32_t found = 0;
    struct dirent *entry;
    while ((entry = readdir(proc)) != NULL) {
        if (entry->d_name[0] < '0' || entry->d_name[0] > '9' || terminal_of(entry->d_name) != own) continue;
        if (found < count) processes[found] = (uint32_t)atoi(entry->d_name);
        found++;
    }
    closedir(proc);
    return found;
}

int SetSystemTime(const SYSTEMTIME *time)
{
    const char *offset_file = getenv("FAKETIME_TIMESTAMP_FILE");
    if (!offset_file) { errno = EPERM; return 0; }
    struct tm wanted = { .tm_year = time->year - 1900, .tm_mon = time->month - 1, .tm_mday = time->day,
                         .tm_hour = time->hour, .tm_min = time->minute, .tm_sec = time->second };
    /* The real clock, asked of the kernel directly, since libfaketime answers the library calls. */
    struct timespec now;
    syscall(SYS_clock_gettime, CLOCK_REALTIME, &now);
    double offset = (double)(timegm(&wanted) - now.tv_sec) + time->milliseconds / 1000.0 - now.tv_nsec / 1e9;
    FILE *file = fopen(offset_file, "w");
    if (!file) return 0;
    fprintf(file, "%+.3f\n", offset);
    return fclose(file) == 0;
}
