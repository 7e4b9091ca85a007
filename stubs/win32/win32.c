/*
 * Stand-in for the Windows DLLs (kernel32, user32, advapi32, shell32, ewfapi, susi) that the
 * programs call through Declare / DllImport. Mono loads libwin32.so in their place through the
 * <dllmap> lines that Win32Stub.targets writes into X.exe.config / X.dll.config.
 * Only the entry points that a job reaches are here; each does the plain thing on this machine.
 *
 * State files live in the folder named by the environment variable WIN32STUB_STATE
 * (default: the working directory):
 *   ExitWindowsEx.log  one line per reboot/shutdown request (time, flags, reason)
 *   ewf.state          the write filter: volume=, enabled=, commits=, overlaysize= (key=value lines)
 *   susi.state         GPIO pins: one line "pin dir level" per pin touched
 *   susi.log           every pin write in order: "pin level" (so a run can read a shifted pattern)
 */
#define _GNU_SOURCE
#include <errno.h>
#include <spawn.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <time.h>
#include <unistd.h>

typedef int BOOL;
extern char **environ;

static const char *state_file(const char *name, char *buf, size_t len)
{
    const char *dir = getenv("WIN32STUB_STATE");
    if (dir == NULL || *dir == 0)
        dir = ".";
    snprintf(buf, len, "%s/%s", dir, name);
    return buf;
}

/* ---------------- kernel32 ---------------- */

BOOL GetComputerName(char *buf, int *size)
{
    char host[256];
    size_t n;
    if (gethostname(host, sizeof host) != 0)
        return 0;
    host[sizeof host - 1] = 0;
    n = strlen(host);
    if (size == NULL || buf == NULL || (size_t)*size < n + 1) {
        if (size != NULL)
            *size = (int)n + 1;
        return 0;
    }
    memcpy(buf, host, n + 1);
    *size = (int)n;
    return 1;
}

BOOL QueryPerformanceFrequency(int64_t *freq)
{
    *freq = 1000000000LL;
    return 1;
}

BOOL QueryPerformanceCounter(int64_t *count)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    *count = (int64_t)ts.tv_sec * 1000000000LL + ts.tv_nsec;
    return 1;
}

void RtlMoveMemory(void *dst, const void *src, size_t len)
{
    memmove(dst, src, len);
}

/* DRIVE_NO_ROOT_DIR 1, DRIVE_REMOVABLE 2, DRIVE_FIXED 3: a path under a mount point for
 * removable media counts as removable, any other existing path as fixed. */
int GetDriveTypeA(const char *path)
{
    struct stat st;
    if (path == NULL || stat(path, &st) != 0)
        return 1;
    if (strncmp(path, "/media/", 7) == 0 || strncmp(path, "/run/media/", 11) == 0 ||
        strncmp(path, "/mnt/", 5) == 0)
        return 2;
    return 3;
}

int GetCurrentProcess(void)
{
    return -1;   /* the pseudo-handle of the calling process */
}

BOOL CloseHandle(int handle)
{
    return 1;
}

/* Under Mono a FileStream's handle is the file descriptor. */
BOOL FlushFileBuffers(int handle)
{
    return fsync(handle) == 0;
}

/* ---------------- advapi32 ---------------- */

BOOL OpenProcessToken(int process, int access, int *token)
{
    *token = 0x100 + (access & 0xff);
    return 1;
}

typedef struct { int32_t low; int32_t high; } LUID;

BOOL LookupPrivilegeValue(const char *system, const char *name, LUID *luid)
{
    if (name == NULL || strcasecmp(name, "SeShutdownPrivilege") != 0)
        return 0;
    luid->low = 19;   /* SE_SHUTDOWN_PRIVILEGE */
    luid->high = 0;
    return 1;
}

BOOL AdjustTokenPrivileges(int token, int disableAll, void *newState, int bufLen, int prev, int retLen)
{
    return 1;
}

/* ---------------- user32 ---------------- */

/* Records the request instead of shutting the machine down. */
BOOL ExitWindowsEx(int flags, int reason)
{
    char path[4096];
    FILE *f = fopen(state_file("ExitWindowsEx.log", path, sizeof path), "a");
    time_t now = time(NULL);
    char stamp[32];
    if (f == NULL)
        return 0;
    strftime(stamp, sizeof stamp, "%Y-%m-%dT%H:%M:%S", localtime(&now));
    fprintf(f, "%s flags=%d reason=%d\n", stamp, flags, reason);
    fclose(f);
    return 1;
}

/* No window manager calls here: the window stays where it is. */
BOOL MoveWindow(int hwnd, int x, int y, int width, int height, BOOL repaint)
{
    return hwnd != 0;
}

/* ---------------- shell32 ---------------- */

void *ExtractIcon(int instance, const char *file, int index)
{
    return NULL;   /* no icons here */
}

/* Starts the program (an executable file) with the parameters split at blanks, in the given
 * folder. Returns > 32 on success, 2 (file not found), 3 (path not found) or 31 (no program). */
intptr_t ShellExecute(int hwnd, const char *op, const char *file, const char *params,
                      const char *dir, int show)
{
    char *argv[64], *copy = NULL, *tok, *save;
    int argc = 0;
    pid_t pid;
    posix_spawn_file_actions_t fa;
    struct stat st;
    int rc;

    if (file == NULL || stat(file, &st) != 0)
        return 2;
    if (dir != NULL && *dir != 0 && stat(dir, &st) != 0)
        return 3;
    if (access(file, X_OK) != 0)
        return 31;
    argv[argc++] = (char *)file;
    if (params != NULL) {
        copy = strdup(params);
        for (tok = strtok_r(copy, " \t", &save); tok != NULL && argc < 63; tok = strtok_r(NULL, " \t", &save))
            argv[argc++] = tok;
    }
    argv[argc] = NULL;
    posix_spawn_file_actions_init(&fa);
    if (dir != NULL && *dir != 0)
        posix_spawn_file_actions_addchdir_np(&fa, dir);
    rc = posix_spawn(&pid, file, &fa, NULL, argv, environ);
    posix_spawn_file_actions_destroy(&fa);
    free(copy);
    return rc == 0 ? 42 : 31;
}

/* ---------------- ewfapi ---------------- */

typedef struct {
    char volume[256];
    long long enabled, commits, overlaysize;
} EWFSTATE;

static void ewf_load(EWFSTATE *s)
{
    char path[4096], line[256];
    FILE *f;
    strcpy(s->volume, "\\\\.\\C:");
    s->enabled = 0;
    s->commits = 0;
    s->overlaysize = 0;
    f = fopen(state_file("ewf.state", path, sizeof path), "r");
    if (f == NULL)
        return;
    while (fgets(line, sizeof line, f) != NULL) {
        line[strcspn(line, "\r\n")] = 0;
        if (strncmp(line, "volume=", 7) == 0)
            snprintf(s->volume, sizeof s->volume, "%s", line + 7);
        else if (strncmp(line, "enabled=", 8) == 0)
            s->enabled = atoll(line + 8);
        else if (strncmp(line, "commits=", 8) == 0)
            s->commits = atoll(line + 8);
        else if (strncmp(line, "overlaysize=", 12) == 0)
            s->overlaysize = atoll(line + 12);
    }
    fclose(f);
}

static BOOL ewf_save(const EWFSTATE *s)
{
    char path[4096];
    FILE *f = fopen(state_file("ewf.state", path, sizeof path), "w");
    if (f == NULL)
        return 0;
    fprintf(f, "volume=%s\nenabled=%lld\ncommits=%lld\noverlaysize=%lld\n",
            s->volume, s->enabled, s->commits, s->overlaysize);
    fclose(f);
    return 1;
}

#define EWF_VOLUME_HANDLE 0x4557
#define EWF_STORE_HANDLE 0x4558

/* The volume name comes as UTF-16LE bytes ("\\.\C:"); only the protected volume opens. */
int EwfMgrOpenProtected(const uint16_t *volume)
{
    EWFSTATE s;
    char name[64];
    int i;
    for (i = 0; i < 63 && volume[i] != 0; i++)
        name[i] = (char)volume[i];
    name[i] = 0;
    ewf_load(&s);
    if (strcasecmp(name, s.volume) != 0)
        return -1;
    ewf_save(&s);
    return EWF_VOLUME_HANDLE;
}

int EwfMgrOpenOverlayStore(BOOL async)
{
    return EWF_STORE_HANDLE;
}

BOOL EwfMgrClose(int handle)
{
    return handle == EWF_VOLUME_HANDLE || handle == EWF_STORE_HANDLE;
}

BOOL EwfMgrEnable(int handle)
{
    EWFSTATE s;
    if (handle != EWF_VOLUME_HANDLE)
        return 0;
    ewf_load(&s);
    s.enabled = 1;
    return ewf_save(&s);
}

BOOL EwfMgrDisable(int handle, BOOL commit)
{
    EWFSTATE s;
    if (handle != EWF_VOLUME_HANDLE)
        return 0;
    ewf_load(&s);
    s.enabled = 0;
    if (commit)
        s.commits++;
    return ewf_save(&s);
}

BOOL EwfMgrCommit(int handle)
{
    EWFSTATE s;
    if (handle != EWF_VOLUME_HANDLE)
        return 0;
    ewf_load(&s);
    s.commits++;
    return ewf_save(&s);
}

/* EWF_OVERLAY_STORE_CONFIG, packed: FormatVersion (4), VolumeSize (8) at offset 4, ...
 * The caller frees the block with Marshal.FreeHGlobal (free() under Mono). */
void *EwfMgrGetOverlayStoreConfig(int handle)
{
    EWFSTATE s;
    unsigned char *p;
    if (handle != EWF_STORE_HANDLE)
        return NULL;
    ewf_load(&s);
    p = calloc(1, 128);
    if (p != NULL)
        memcpy(p + 4, &s.overlaysize, 8);
    return p;
}

/* ---------------- susi (board GPIO) ---------------- */

#define SUSI_PINS 32
static int susi_dir[SUSI_PINS], susi_level[SUSI_PINS], susi_used[SUSI_PINS];

static BOOL susi_save(void)
{
    char path[4096];
    int i;
    FILE *f = fopen(state_file("susi.state", path, sizeof path), "w");
    if (f == NULL)
        return 0;
    for (i = 0; i < SUSI_PINS; i++)
        if (susi_used[i])
            fprintf(f, "%d %d %d\n", i, susi_dir[i], susi_level[i]);
    fclose(f);
    return 1;
}

BOOL SusiDllInit(void)
{
    char path[4096];
    FILE *f = fopen(state_file("susi.state", path, sizeof path), "r");
    int pin, dir, level;
    if (f == NULL)
        return 1;
    while (fscanf(f, "%d %d %d", &pin, &dir, &level) == 3)
        if (pin >= 0 && pin < SUSI_PINS) {
            susi_used[pin] = 1;
            susi_dir[pin] = dir;
            susi_level[pin] = level;
        }
    fclose(f);
    return 1;
}

/* Dir 1 = input, 0 = output; the mask holds one bit per pin, set for inputs. */
BOOL SusiIOSetDirection(int pin, int dir, int *mask)
{
    int i;
    if (pin < 0 || pin >= SUSI_PINS)
        return 0;
    susi_used[pin] = 1;
    susi_dir[pin] = dir ? 1 : 0;
    if (mask != NULL) {
        *mask = 0;
        for (i = 0; i < SUSI_PINS; i++)
            if (susi_dir[i])
                *mask |= 1 << i;
    }
    return susi_save();
}

BOOL SusiIOWriteEx(int pin, int level)
{
    char path[4096];
    FILE *f;
    if (pin < 0 || pin >= SUSI_PINS || susi_dir[pin])
        return 0;
    susi_used[pin] = 1;
    susi_level[pin] = level ? 1 : 0;
    f = fopen(state_file("susi.log", path, sizeof path), "a");
    if (f != NULL) {
        fprintf(f, "%d %d\n", pin, susi_level[pin]);
        fclose(f);
    }
    return susi_save();
}
