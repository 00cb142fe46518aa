/* Stand-in for the Windows DLLs that KIMonitor's Declares reach (kernel32, wtsapi32, advapi32,
 * userenv, HID, SetupApi), which this machine lacks; KIMonitor.exe.config maps them here with
 * <dllmap>. Only the functions the jobs call are here. The session and token calls succeed;
 * CreateProcessAsUserA really starts the named program; the memory, string and semaphore calls do
 * their real work. The USB licence key is a device and is never emulated: the HID calls report
 * that no HID device is present, so every key routine returns its no-key code. */
#include <errno.h>
#include <fcntl.h>
#include <semaphore.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <sys/wait.h>
#include <time.h>
#include <unistd.h>

typedef struct { intptr_t hProcess, hThread; int32_t dwProcessId, dwThreadId; } PROCESS_INFORMATION;

/* Handles start at 0x100: semaphores are slots in this table, tokens are fixed values. */
#define FIRST_HANDLE 0x100
#define MAX_SEMAPHORES 64
#define TOKEN_HANDLE 0x7000
static struct { sem_t *sem; int max; } semaphores[MAX_SEMAPHORES];

int WTSGetActiveConsoleSessionId(void) { return 1; }
int WTSQueryUserToken(int session, intptr_t *token) { *token = TOKEN_HANDLE; return 1; }
int DuplicateTokenEx(intptr_t token, int access, void *sa, int level, int type, intptr_t *dup)
{
    *dup = TOKEN_HANDLE + 1;
    return 1;
}
int CreateEnvironmentBlock(intptr_t *env, intptr_t token, int inherit) { *env = 0; return 1; }

static char *unix_path(const char *path)
{
    char *p = strdup(path ? path : "");
    for (char *c = p; *c; c++)
        if (*c == '\\')
            *c = '/';
    return p;
}

/* Starts app in dir with the command line, less its leading space, as its one argument. The
 * program runs detached (a grandchild), so it never lingers as a zombie of the caller. */
int CreateProcessAsUserA(intptr_t token, const char *app, const char *cmd, void *pa, void *ta, int inherit,
                         int flags, void *env, const char *dir, void *si, PROCESS_INFORMATION *pi)
{
    char *file = unix_path(app), *cwd = unix_path(dir);
    const char *arg = (cmd && *cmd == ' ') ? cmd + 1 : cmd;
    int ok = 0, fds[2];
    if (access(file, X_OK) == 0 && pipe(fds) == 0) {
        pid_t child = fork();
        if (child == 0) {
            pid_t grandchild = fork();
            if (grandchild == 0) {
                close(fds[0]);
                close(fds[1]);
                if (*cwd && chdir(cwd) != 0)
                    _exit(127);
                char *argv[] = { file, (arg && *arg) ? (char *)arg : NULL, NULL };
                execv(file, argv);
                _exit(127);
            }
            write(fds[1], &grandchild, sizeof grandchild);
            _exit(0);
        }
        pid_t started = -1;
        if (child > 0) {
            read(fds[0], &started, sizeof started);
            waitpid(child, NULL, 0);
        }
        close(fds[0]);
        close(fds[1]);
        if (started > 0) {
            memset(pi, 0, sizeof *pi);
            pi->dwProcessId = started;
            ok = 1;
        }
    }
    int saved = errno;
    free(file);
    free(cwd);
    errno = saved;
    return ok;
}

int CloseHandle(int handle)
{
    int i = handle - FIRST_HANDLE;
    if (i >= 0 && i < MAX_SEMAPHORES && semaphores[i].sem) {
        sem_close(semaphores[i].sem);
        semaphores[i].sem = NULL;
    }
    return 1;
}

void RtlMoveMemory(void *dest, const void *source, int length) { memmove(dest, source, length); }
int lstrlenA(const char *s) { return s ? (int)strlen(s) : 0; }

/* A named semaphore is shared by every process on the machine, as on Windows. */
int CreateSemaphoreA(int attributes, int initial, int max, const char *name)
{
    char sem_name[256] = "/";
    strncat(sem_name, name ? name : "unnamed", sizeof sem_name - 2);
    for (char *c = sem_name + 1; *c; c++)
        if (*c == '/' || *c == '\\')
            *c = '_';
    for (int i = 0; i < MAX_SEMAPHORES; i++)
        if (!semaphores[i].sem) {
            sem_t *sem = sem_open(sem_name, O_CREAT, 0600, initial);
            if (sem == SEM_FAILED)
                return 0;
            semaphores[i].sem = sem;
            semaphores[i].max = max;
            return FIRST_HANDLE + i;
        }
    return 0;
}

int WaitForSingleObject(int handle, int milliseconds)
{
    int i = handle - FIRST_HANDLE;
    if (i < 0 || i >= MAX_SEMAPHORES || !semaphores[i].sem)
        return -1; /* WAIT_FAILED */
    if (milliseconds == -1)
        return sem_wait(semaphores[i].sem) == 0 ? 0 : -1;
    struct timespec until;
    clock_gettime(CLOCK_REALTIME, &until);
    until.tv_sec += milliseconds / 1000;
    until.tv_nsec += (long)(milliseconds % 1000) * 1000000;
    if (until.tv_nsec >= 1000000000) {
        until.tv_sec++;
        until.tv_nsec -= 1000000000;
    }
    if (sem_timedwait(semaphores[i].sem, &until) == 0)
        return 0;
    return errno == ETIMEDOUT ? 0x102 : -1; /* WAIT_TIMEOUT */
}

int ReleaseSemaphore(int handle, int count, int *previous)
{
    int i = handle - FIRST_HANDLE, value;
    if (i < 0 || i >= MAX_SEMAPHORES || !semaphores[i].sem || sem_getvalue(semaphores[i].sem, &value) != 0
        || value + count > semaphores[i].max)
        return 0;
    if (previous)
        *previous = value;
    while (count-- > 0)
        sem_post(semaphores[i].sem);
    return 1;
}

/* The HID interface class GUID {4D1E55B2-F16F-11CF-88CB-001111000030}. */
int HidD_GetHidGuid(unsigned char *guid)
{
    static const unsigned char hid[16] = { 0xB2, 0x55, 0x1E, 0x4D, 0x6F, 0xF1, 0xCF, 0x11,
                                           0x88, 0xCB, 0x00, 0x11, 0x11, 0x00, 0x00, 0x30 };
    memcpy(guid, hid, sizeof hid);
    return 1;
}

/* No HID device is present: the device list cannot be had (INVALID_HANDLE_VALUE). */
int SetupDiGetClassDevsA(void *guid, int enumerator, int parent, int flags) { return -1; }
