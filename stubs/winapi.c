/* Stand-in, for running under Mono on Linux, of the four Windows calls that processUser makes
 * (kernel32, wtsapi32 and advapi32 are not to be had here). Built into libkernel32.so,
 * libwtsapi32.so and libadvapi32.so, which Mono loads from LD_LIBRARY_PATH; Mono maps kernel32.dll
 * to its own symbols, so libkernel32.so is also put in LD_PRELOAD. The session is
 * this process's session; the program is started as this process's user, with its
 * environment and working folder. */
#include <pthread.h>
#include <spawn.h>
#include <stdint.h>
#include <stdlib.h>
#include <sys/wait.h>
#include <unistd.h>

extern char **environ;

typedef struct {
    intptr_t hProcess;
    intptr_t hThread;
    int32_t dwProcessId;
    int32_t dwThreadId;
} PROCESS_INFORMATION;

int32_t WTSGetActiveConsoleSessionId(void)
{
    return (int32_t)getsid(0);
}

int32_t WTSQueryUserToken(int32_t sessionId, intptr_t *phToken)
{
    *phToken = sessionId;
    return 1;
}

/* Waits for the program to end, so that it does not stay in the process list. */
static void *reap(void *pid)
{
    waitpid((pid_t)(intptr_t)pid, NULL, 0);
    return NULL;
}

/* lpApplicationName arrives as UTF-16 and is started as it is, with no command line or shell. */
int32_t CreateProcessAsUser(intptr_t hToken, const uint16_t *lpApplicationName,
                            const uint16_t *lpCommandLine, void *lpProcessAttributes,
                            void *lpThreadAttributes, int32_t bInheritHandles,
                            int32_t dwCreationFlags, void *lpEnvironment,
                            const uint16_t *lpCurrentDirectory, void *lpStartupInfo,
                            PROCESS_INFORMATION *lpProcessInformation)
{
    char path[4096];
    size_t n = 0;
    pid_t pid;
    pthread_t thread;

    for (; lpApplicationName && *lpApplicationName && n + 3 < sizeof path; lpApplicationName++) {
        uint16_t c = *lpApplicationName;
        if (c < 0x80) {
            path[n++] = (char)c;
        } else if (c < 0x800) {
            path[n++] = (char)(0xC0 | c >> 6);
            path[n++] = (char)(0x80 | (c & 0x3F));
        } else {
            path[n++] = (char)(0xE0 | c >> 12);
            path[n++] = (char)(0x80 | (c >> 6 & 0x3F));
            path[n++] = (char)(0x80 | (c & 0x3F));
        }
    }
    path[n] = 0;

    char *argv[] = { path, NULL };
    if (n == 0 || posix_spawn(&pid, path, NULL, NULL, argv, environ) != 0)
        return 0;
    if (pthread_create(&thread, NULL, reap, (void *)(intptr_t)pid) == 0)
        pthread_detach(thread);
    lpProcessInformation->hProcess = pid;
    lpProcessInformation->hThread = pid;
    lpProcessInformation->dwProcessId = pid;
    lpProcessInformation->dwThreadId = pid;
    return 1;
}

int32_t CloseHandle(intptr_t hObject)
{
    return 1;
}
