/*
 * Stand-in for the Windows kernel32/advapi32/wininet DLLs under Mono on Linux
 * (reached through the dllmaps in the assemblies' .config files).
 * This file: the thread's last error, named file mappings shared between
 * processes (POSIX shared memory; the creator holds a lock on it, so a mapping
 * whose creator has died counts as gone), no-op security descriptors, and the
 * few calls the VB service declares (Sleep, OutputDebugStringA, process and
 * session ids, MoveFileExA, InternetGetConnectedState).
 * Events, semaphores and waits are in events.c.
 */
#define _GNU_SOURCE
#include <errno.h>
#include <fcntl.h>
#include <pthread.h>
#include <sched.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/mman.h>
#include <sys/stat.h>
#include <unistd.h>

#define ERROR_FILE_NOT_FOUND 2
#define ERROR_INVALID_HANDLE 6
#define ERROR_ALREADY_EXISTS 183

static __thread uint32_t last_error;
uint32_t GetLastError(void) { return last_error; }
void SetLastError(uint32_t e) { last_error = e; }

/* Kernel object name (may hold '\' and '/') -> shared memory name "/w32.<name>". */
__attribute__((visibility("hidden"))) void w32_shm_name(const char *name, char *out, size_t n)
{
    size_t j = snprintf(out, n, "/w32.");
    for (; *name && j + 4 < n; name++) {
        if (*name == '/' || *name == '\\' || *name == '%')
            j += snprintf(out + j, n - j, "%%%02X", (unsigned char)*name);
        else
            out[j++] = *name;
    }
    out[j] = 0;
}

/* ---- file mappings ---- */
struct fmap { struct fmap *next; int fd; int owner; char name[300]; };
struct view { struct view *next; void *addr; size_t size; };
static struct fmap *maps;
static struct view *views;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

static struct fmap *add_map(int fd, int owner, const char *name)
{
    struct fmap *m = calloc(1, sizeof *m);
    m->fd = fd; m->owner = owner;
    snprintf(m->name, sizeof m->name, "%s", name);
    pthread_mutex_lock(&lock);
    m->next = maps; maps = m;
    pthread_mutex_unlock(&lock);
    return m;
}

static struct fmap *find_map(void *h)
{
    struct fmap *m;
    for (m = maps; m && m != h; m = m->next) ;
    return m;
}

void *CreateFileMapping(intptr_t hFile, void *sa, uint32_t prot, uint32_t hi, uint32_t lo, const char *name)
{
    char shm[300] = "";
    off_t size = ((off_t)hi << 32) | lo;
    int fd;
    if (hFile != -1) { last_error = ERROR_INVALID_HANDLE; return NULL; } /* only the paging file */
    if (name && *name) {
        struct flock fl = { .l_type = F_WRLCK, .l_whence = SEEK_SET, .l_len = 1 };
        w32_shm_name(name, shm, sizeof shm);
        fd = shm_open(shm, O_RDWR | O_CREAT, 0666);
        if (fd < 0) { last_error = ERROR_FILE_NOT_FOUND; return NULL; }
        fchmod(fd, 0666);
        if (fcntl(fd, F_OFD_SETLK, &fl) < 0) {    /* a live creator holds it */
            last_error = ERROR_ALREADY_EXISTS;
            return add_map(fd, 0, shm);
        }
    } else {
        fd = memfd_create("w32map", MFD_CLOEXEC);
    }
    if (fd < 0 || ftruncate(fd, 0) < 0 || ftruncate(fd, size) < 0) { /* new, or left by a dead process */
        if (fd >= 0) close(fd);
        last_error = ERROR_FILE_NOT_FOUND;
        return NULL;
    }
    last_error = 0;
    return add_map(fd, *shm != 0, shm);
}
void *CreateFileMappingA(intptr_t f, void *sa, uint32_t p, uint32_t hi, uint32_t lo, const char *n)
    __attribute__((alias("CreateFileMapping")));

void *OpenFileMapping(uint32_t access, int inherit, const char *name)
{
    char shm[300];
    struct flock fl = { .l_type = F_WRLCK, .l_whence = SEEK_SET, .l_len = 1 };
    int fd;
    w32_shm_name(name ? name : "", shm, sizeof shm);
    fd = shm_open(shm, O_RDWR, 0);
    if (fd >= 0 && (fcntl(fd, F_OFD_GETLK, &fl) < 0 || fl.l_type == F_UNLCK)) {
        close(fd);                                 /* its creator is gone */
        fd = -1;
    }
    if (fd < 0) { last_error = ERROR_FILE_NOT_FOUND; return NULL; }
    last_error = 0;
    return add_map(fd, 0, shm);
}
void *OpenFileMappingA(uint32_t a, int i, const char *n) __attribute__((alias("OpenFileMapping")));

void *MapViewOfFile(void *h, uint32_t access, uint32_t hi, uint32_t lo, uint32_t bytes)
{
    struct fmap *m;
    struct stat st;
    struct view *v;
    off_t off = ((off_t)hi << 32) | lo;
    void *a;
    pthread_mutex_lock(&lock);
    m = find_map(h);
    pthread_mutex_unlock(&lock);
    if (!m || fstat(m->fd, &st) < 0) { last_error = ERROR_INVALID_HANDLE; return NULL; }
    if (!bytes) bytes = st.st_size - off;
    a = mmap(NULL, bytes, PROT_READ | PROT_WRITE, MAP_SHARED, m->fd, off);
    if (a == MAP_FAILED) { last_error = ERROR_INVALID_HANDLE; return NULL; }
    v = malloc(sizeof *v);
    v->addr = a; v->size = bytes;
    pthread_mutex_lock(&lock);
    v->next = views; views = v;
    pthread_mutex_unlock(&lock);
    last_error = 0;
    return a;
}

int UnmapViewOfFile(void *addr)
{
    struct view **p, *v = NULL;
    pthread_mutex_lock(&lock);
    for (p = &views; *p; p = &(*p)->next)
        if ((*p)->addr == addr) { v = *p; *p = v->next; break; }
    pthread_mutex_unlock(&lock);
    if (!v) { last_error = ERROR_INVALID_HANDLE; return 0; }
    munmap(v->addr, v->size);
    free(v);
    return 1;
}

/* Mappings are closed here; wait handles belong to Mono, which closes them itself. */
int CloseHandle(void *h)
{
    struct fmap **p, *m = NULL;
    pthread_mutex_lock(&lock);
    for (p = &maps; *p; p = &(*p)->next)
        if (*p == h) { m = *p; *p = m->next; break; }
    pthread_mutex_unlock(&lock);
    if (m) {
        if (m->owner) shm_unlink(m->name);
        close(m->fd);
        free(m);
    }
    return 1;
}

/* ---- advapi32: security descriptors are not enforced here ---- */
int InitializeSecurityDescriptor(uint8_t *sd, uint32_t revision)
{
    if (!sd) { last_error = 87; return 0; }
    sd[0] = (uint8_t)revision;
    return 1;
}
int SetSecurityDescriptorDacl(void *sd, int present, void *dacl, int defaulted) { return sd != NULL; }
int IsValidSecurityDescriptor(void *sd) { return sd != NULL; }

/* ---- what the VB service declares ---- */
int Sleep(int ms) { if (ms > 0) usleep((useconds_t)ms * 1000); else sched_yield(); return 1; }

void OutputDebugStringA(const char *s)
{
    if (getenv("WINAPI_DEBUG") && s) fputs(s, stderr);  /* no debugger listens here */
}

uint32_t GetCurrentProcessId(void) { return (uint32_t)getpid(); }

/* One interactive session on this machine: every process is in session 1. */
int ProcessIdToSessionId(uint32_t pid, uint32_t *session)
{
    if (!session) return 0;
    *session = 1;
    return 1;
}

#define MOVEFILE_REPLACE_EXISTING 1
#define MOVEFILE_DELAY_UNTIL_REBOOT 4
/* Delayed moves are recorded, one "from<TAB>to" line each, in $WINAPI_PENDING_RENAMES
   (default /var/tmp/PendingFileRenameOperations); nothing here replays them. */
int MoveFileExA(const char *from, const char *to, uint32_t flags)
{
    char a[4096], b[4096];
    char *q;
    if (!from) { last_error = 87; return 0; }
    if (flags & MOVEFILE_DELAY_UNTIL_REBOOT) {
        const char *path = getenv("WINAPI_PENDING_RENAMES");
        FILE *f = fopen(path ? path : "/var/tmp/PendingFileRenameOperations", "a");
        if (!f) { last_error = 5; return 0; }
        fprintf(f, "%s\t%s\n", from, to ? to : "");
        fclose(f);
        return 1;
    }
    snprintf(a, sizeof a, "%s", from);
    snprintf(b, sizeof b, "%s", to ? to : "");
    for (q = a; *q; q++) if (*q == '\\') *q = '/';
    for (q = b; *q; q++) if (*q == '\\') *q = '/';
    if (!to || !*to) return unlink(a) == 0;
    if (!(flags & MOVEFILE_REPLACE_EXISTING) && access(b, F_OK) == 0) { last_error = ERROR_ALREADY_EXISTS; return 0; }
    if (rename(a, b) < 0) { last_error = errno == ENOENT ? ERROR_FILE_NOT_FOUND : 5; return 0; }
    return 1;
}

/* wininet: this machine has no internet connection. */
int InternetGetConnectedState(int flags, uint32_t reserved) { return 0; }
