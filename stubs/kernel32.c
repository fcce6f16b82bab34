/* Stand-in for the Windows kernel32 calls the two programs declare (Sleep, OpenProcess,
   GetExitCodeProcess, CloseHandle), built as libkernel32.so beside each exe for Mono. */
#include <signal.h>
#include <stdio.h>
#include <unistd.h>

void Sleep(int ms) { usleep((useconds_t)ms * 1000); }

int OpenProcess(int access, int inherit, int pid) { return pid; }

/* 259 (STILL_ACTIVE) while the process lives; a zombie counts as gone. */
int GetExitCodeProcess(int handle, int *code)
{
    char path[64], state = 0;
    FILE *f;
    *code = 0;
    if (handle <= 0 || kill(handle, 0) != 0) return 1;
    snprintf(path, sizeof path, "/proc/%d/stat", handle);
    f = fopen(path, "r");
    if (f) {
        if (fscanf(f, "%*d (%*[^)]) %c", &state) != 1) state = 0;
        fclose(f);
    }
    if (state != 'Z') *code = 259;
    return 1;
}

int CloseHandle(int handle) { return 1; }
