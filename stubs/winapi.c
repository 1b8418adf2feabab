/* Windows API stand-in: the kernel32, advapi32.dll and shell32.dll functions that
   src/frmBusnet.vb declares, for Mono on Linux (src/App.config maps those DLLs here).
   A named mutex is a lock file /tmp/<name, \ as _>, held with a shared flock while a
   handle to it is open. CreateProcessWithLogonW logs nobody in: it runs the command
   line as the current user. */
#define _GNU_SOURCE
#include <errno.h>
#include <fcntl.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <sys/file.h>
#include <unistd.h>

#define ERROR_ALREADY_EXISTS 183

static long last_error;

static int open_lock(const char *name, int flags)
{
    char path[300];
    snprintf(path, sizeof path, "/tmp/%s", name);
    for (char *c = path; *c; c++)
        if (*c == '\\') *c = '_';
    return open(path, flags | O_CLOEXEC, 0666);
}

int CreateMutexA(const void *attributes, int initial_owner, const char *name)
{
    int fd = open_lock(name, O_RDONLY | O_CREAT);
    if (fd < 0) return 0;
    int held = flock(fd, LOCK_EX | LOCK_NB) != 0;
    flock(fd, LOCK_SH | LOCK_NB);
    errno = held ? ERROR_ALREADY_EXISTS : 0;
    return fd;
}

int OpenMutexA(int access, int inherit, const char *name)
{
    int fd = open_lock(name, O_RDONLY);
    if (fd < 0) return 0;
    if (flock(fd, LOCK_EX | LOCK_NB) == 0) { /* nobody holds it */
        close(fd);
        return 0;
    }
    return fd;
}

int ReleaseMutex(int handle) { return 1; }
int CloseHandle(int handle) { return close(handle) == 0; }
int InitializeSecurityDescriptor(void *descriptor, int revision) { return 1; }
int SetSecurityDescriptorDacl(void *descriptor, int present, unsigned char dacl, int defaulted) { return 1; }
long GetLastError(void) { return last_error; }

int ExtractIconExA(const char *file, int index, int *large, int *small, int count)
{
    *large = 0;
    *small = 0;
    return 0;
}

int FormatMessageA(int flags, const void *source, int id, int language, char *buffer, int size, void *args)
{
    return 0;
}

typedef struct { intptr_t process, thread; int32_t process_id, thread_id; } PROCESS_INFO;

/* UTF-16 text as UTF-8 (as far as this needs), backslashes as slashes */
static void to_path(const uint16_t *in, char *out, size_t size)
{
    size_t n = 0;
    for (; in && *in && n + 4 < size; in++) {
        uint16_t c = *in == '\\' ? '/' : *in;
        if (c < 0x80) out[n++] = c;
        else if (c < 0x800) { out[n++] = 0xC0 | c >> 6; out[n++] = 0x80 | (c & 0x3F); }
        else { out[n++] = 0xE0 | c >> 12; out[n++] = 0x80 | (c >> 6 & 0x3F); out[n++] = 0x80 | (c & 0x3F); }
    }
    out[n] = 0;
}

int CreateProcessWithLogonW(const uint16_t *user, const uint16_t *domain, const uint16_t *password,
    int logon_flags, const uint16_t *application, const uint16_t *command_line, int creation_flags,
    int environment, const uint16_t *directory, void *startup_info, PROCESS_INFO *process_info)
{
    char command[4096], folder[4096];
    int report[2], child_error = 0;
    to_path(command_line, command, sizeof command);
    to_path(directory, folder, sizeof folder);
    if (pipe2(report, O_CLOEXEC) != 0) { last_error = errno; return 0; }
    pid_t pid = fork();
    if (pid == 0) {
        close(report[0]);
        if (*folder == 0 || chdir(folder) == 0)
            execl("/bin/sh", "sh", "-c", command, (char *)NULL);
        child_error = errno;
        write(report[1], &child_error, sizeof child_error);
        _exit(127);
    }
    close(report[1]);
    if (pid < 0) child_error = errno;
    else if (read(report[0], &child_error, sizeof child_error) <= 0) child_error = 0;
    close(report[0]);
    if (child_error) {
        errno = last_error = child_error == ENOENT ? 2 : child_error;
        return 0;
    }
    memset(process_info, 0, sizeof *process_info);
    process_info->process_id = pid;
    return 1;
}
