/* Stand-in for the Windows DLLs that FenneRio calls (Kernel32, Advapi32, User32, Shell32, ewfapi).
   Not Windows: it reboots nothing, starts nothing and commits nothing. Each call writes one line to
   standard error with its arguments and what it returns, and returns what Windows returns on success,
   but for the EWF call named in the environment variable EWFFAIL (EwfMgrOpenProtected or EwfMgrCommit), which fails.
   Built into one shared library, linked under the names that Mono looks for (see Makefile). */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define TRUE 1
#define FALSE 0
#define SHUTDOWN_PRIVILEGE 19
#define TOKEN_ADJUST_PRIVILEGES 0x20
#define SE_PRIVILEGE_ENABLED 2
#define MAX_HANDLES 64

typedef struct { int LowPart; int HighPart; } LUID;
typedef struct { int PrivilegeCount; LUID Luid; int Attributes; } TOKEN_PRIVILEGES;

static char volumes[MAX_HANDLES][64]; /* volume name by EWF handle */
static int handles = 1, token = 0, token_access = 0, shutdown_enabled = FALSE;

/* Kernel32 */
int GetCurrentProcess(void) {
    fprintf(stderr, "GetCurrentProcess() = -1\n");
    return -1;
}

int CloseHandle(int handle) {
    fprintf(stderr, "CloseHandle(%d) = TRUE\n", handle);
    return TRUE;
}

/* Advapi32 */
int OpenProcessToken(int process, int access, int *tokenHandle) {
    token = *tokenHandle = handles++;
    token_access = access;
    fprintf(stderr, "OpenProcessToken(%d, 0x%x, -> %d) = TRUE\n", process, access, token);
    return TRUE;
}

int LookupPrivilegeValue(const char *system, const char *name, LUID *luid) {
    int ok = name != NULL && strcmp(name, "SeShutdownPrivilege") == 0;
    if (ok) { luid->LowPart = SHUTDOWN_PRIVILEGE; luid->HighPart = 0; }
    fprintf(stderr, "LookupPrivilegeValue(\"%s\", \"%s\", -> %d) = %s\n", system ? system : "", name ? name : "",
            ok ? SHUTDOWN_PRIVILEGE : 0, ok ? "TRUE" : "FALSE");
    return ok;
}

int AdjustTokenPrivileges(int tokenHandle, int disableAll, TOKEN_PRIVILEGES *newState, int bufferLen,
                          int prevState, int returnLen) {
    int ok = tokenHandle == token && (token_access & TOKEN_ADJUST_PRIVILEGES);
    if (ok && !disableAll && newState->PrivilegeCount == 1 && newState->Luid.LowPart == SHUTDOWN_PRIVILEGE
        && newState->Luid.HighPart == 0)
        shutdown_enabled = (newState->Attributes & SE_PRIVILEGE_ENABLED) != 0;
    fprintf(stderr, "AdjustTokenPrivileges(%d, %d, {count %d, luid %d, attributes %d}, %d, %d, %d) = %s\n",
            tokenHandle, disableAll, newState->PrivilegeCount, newState->Luid.LowPart, newState->Attributes,
            bufferLen, prevState, returnLen, ok ? "TRUE" : "FALSE");
    return ok;
}

/* User32 */
int ExitWindowsEx(int flags, int reason) {
    fprintf(stderr, "ExitWindowsEx(%d, %d) = %s\n", flags, reason, shutdown_enabled ? "TRUE" : "FALSE");
    return shutdown_enabled;
}

/* Shell32 */
int ShellExecute(int hwnd, const char *operation, const char *file, const char *params, const char *directory,
                 int show) {
    fprintf(stderr, "ShellExecute(%d, \"%s\", \"%s\", \"%s\", \"%s\", %d) = 42\n", hwnd, operation ? operation : "",
            file ? file : "", params ? params : "", directory ? directory : "", show);
    return 42;
}

/* ewfapi */
static int fails(const char *call) {
    const char *name = getenv("EWFFAIL");
    return name != NULL && strcmp(name, call) == 0;
}

static const char *volume(int handle) {
    return handle > 0 && handle < MAX_HANDLES && volumes[handle][0] ? volumes[handle] : NULL;
}

int EwfMgrOpenProtected(const unsigned char *name) {
    int handle = handles < MAX_HANDLES && !fails("EwfMgrOpenProtected") ? handles++ : -1, i;
    char text[64];
    for (i = 0; i < 63 && (name[2 * i] || name[2 * i + 1]); i++)
        text[i] = name[2 * i + 1] ? '?' : (char)name[2 * i];
    text[i] = 0;
    if (handle > 0) strcpy(volumes[handle], text);
    fprintf(stderr, "EwfMgrOpenProtected(\"%s\") = %d\n", text, handle);
    return handle;
}

int EwfMgrCommit(int handle) {
    const char *name = volume(handle);
    int ok = name != NULL && !fails("EwfMgrCommit");
    fprintf(stderr, "EwfMgrCommit(%d \"%s\") = %s\n", handle, name ? name : "", ok ? "TRUE" : "FALSE");
    return ok;
}

int EwfMgrClose(int handle) {
    const char *name = volume(handle);
    fprintf(stderr, "EwfMgrClose(%d \"%s\") = %s\n", handle, name ? name : "", name ? "TRUE" : "FALSE");
    if (name) volumes[handle][0] = 0;
    return name != NULL;
}
