/*
 * Stand-in for the Windows kernel32 events, semaphores and waits under Mono.
 * Mono can only wait on handles it made itself, so every event or semaphore
 * handed out is a handle of a Mono wait object, made and signalled through
 * Mono's embedding API (the functions are exported by the mono executable).
 * Named events are shared between processes: the name holds a word in POSIX
 * shared memory ("generation << 1 | set-or-reset"). SetEvent/ResetEvent act on
 * this process's Mono event at once and bump the word; in every other process
 * that has the name open a bridge thread waits on the word (futex) and applies
 * the same operation to its own Mono event. A process keeps one Mono event per
 * name and hands out duplicates of it, so the C# side may close its copies.
 * The shared words stay in /dev/shm (w32.<name>), so a process that restarts
 * finds the same event its peers still hold.
 * Semaphores are process-local (MsgConnect's have no name).
 */
#define _GNU_SOURCE
#include <fcntl.h>
#include <linux/futex.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/mman.h>
#include <sys/stat.h>
#include <sys/syscall.h>
#include <unistd.h>

/* Mono embedding API, resolved from the running mono executable */
extern void *mono_get_root_domain(void);
extern void *mono_thread_attach(void *domain);
extern void *mono_get_corlib(void);
extern void *mono_image_loaded(const char *name);
extern void *mono_assembly_load_with_partial_name(const char *name, int *status);
extern void *mono_assembly_get_image(void *assembly);
extern void *mono_class_from_name(void *image, const char *name_space, const char *name);
extern void *mono_class_get_method_from_name(void *klass, const char *name, int param_count);
extern void *mono_runtime_invoke(void *method, void *obj, void **params, void **exc);
extern void *mono_object_unbox(void *obj);
extern void mono_thread_detach(void *thread);
extern void mono_thread_info_detach(void);

extern void SetLastError(uint32_t e);
extern void w32_shm_name(const char *name, char *out, size_t n);

static void *m_ev_create, *m_ev_set, *m_ev_reset, *m_dup, *m_wait, *m_sem_create, *m_sem_release;
static pthread_once_t once = PTHREAD_ONCE_INIT;

static void init(void)
{
    void *corlib = mono_get_corlib(), *sys = mono_image_loaded("System"), *c;
    c = mono_class_from_name(corlib, "System.Threading", "NativeEventCalls");
    m_ev_create = mono_class_get_method_from_name(c, "CreateEvent_internal", 4);
    m_ev_set = mono_class_get_method_from_name(c, "SetEvent_internal", 1);
    m_ev_reset = mono_class_get_method_from_name(c, "ResetEvent_internal", 1);
    c = mono_class_from_name(corlib, "System.IO", "MonoIO");
    m_dup = mono_class_get_method_from_name(c, "DuplicateHandle", 8);
    c = mono_class_from_name(corlib, "System.Threading", "WaitHandle");
    m_wait = mono_class_get_method_from_name(c, "Wait_internal", 4);
    if (!sys) {
        void *a = mono_assembly_load_with_partial_name("System", NULL);
        sys = a ? mono_assembly_get_image(a) : NULL;
    }
    c = sys ? mono_class_from_name(sys, "System.Threading", "Semaphore") : NULL;
    if (c) {
        m_sem_create = mono_class_get_method_from_name(c, "CreateSemaphore_internal", 4);
        m_sem_release = mono_class_get_method_from_name(c, "ReleaseSemaphore_internal", 3);
    }
}

/* Calls a static Mono method; returns a pointer to its unboxed result, or NULL. */
static void *call(void **method, void **args)
{
    void *exc = NULL, *r;
    pthread_once(&once, init);
    if (!*method) return NULL;
    r = mono_runtime_invoke(*method, NULL, args, &exc);
    return exc || !r ? NULL : mono_object_unbox(r);
}

static intptr_t mono_event(int manual, int initial)
{
    uint8_t m = manual != 0, i = initial != 0;
    int32_t err = 0;
    void *args[] = { &m, &i, NULL, &err };
    intptr_t *h = call(&m_ev_create, args);
    return h ? *h : 0;
}

static int mono_signal(intptr_t h, int set)
{
    void *args[] = { &h };
    uint8_t *r = call(set ? &m_ev_set : &m_ev_reset, args);
    return r && *r;
}

/* Another reference to the same Mono handle (same value), so the object outlives the caller's Close. */
static intptr_t duplicate(intptr_t h)
{
    intptr_t none = 0, target = 0;
    int32_t access = 0, inherit = 0, options = 2 /* DUPLICATE_SAME_ACCESS */, err = 0;
    void *args[] = { &none, &h, &none, &target, &access, &inherit, &options, &err };
    uint8_t *ok = call(&m_dup, args);
    return ok && *ok ? target : 0;
}

/* ---- named events ---- */
struct ev {
    struct ev *next;
    char name[300];
    intptr_t h;                  /* this process's Mono event */
    uint32_t *word;              /* shared: generation << 1 | 1 set / 0 reset; word[1]: manual */
    uint32_t seen, mine;         /* last word the bridge handled / this process wrote */
};
static struct ev *events;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

/* Waits for other processes' operations on one named event; attached to Mono
   only while it applies one, so Mono neither waits for it at exit nor stops it for the GC. */
static void *bridge(void *arg)
{
    struct ev *e = arg;
    uint32_t w;
    void *thread;
    for (;;) {
        while ((w = __atomic_load_n(e->word, __ATOMIC_ACQUIRE)) == e->seen)
            syscall(SYS_futex, e->word, FUTEX_WAIT, w, NULL, NULL, 0);
        e->seen = w;
        if (w == __atomic_load_n(&e->mine, __ATOMIC_ACQUIRE))   /* our own operation */
            continue;
        thread = mono_thread_attach(mono_get_root_domain());
        mono_signal(e->h, w & 1);
        mono_thread_detach(thread);
        mono_thread_info_detach();
    }
    return NULL;
}

static intptr_t named_event(const char *name, int create, int manual, int initial)
{
    char shm[300];
    struct ev *e;
    pthread_t t;
    int fd, existed = 0;
    w32_shm_name(name, shm, sizeof shm);
    pthread_mutex_lock(&lock);
    for (e = events; e && strcmp(e->name, shm); e = e->next) ;
    if (e) {
        pthread_mutex_unlock(&lock);
        SetLastError(create ? 183 : 0);
        return duplicate(e->h);
    }
    fd = create ? shm_open(shm, O_RDWR | O_CREAT | O_EXCL, 0666) : -1;
    if (fd >= 0) {
        fchmod(fd, 0666);
        if (ftruncate(fd, 2 * sizeof(uint32_t)) < 0) { close(fd); fd = -1; }
    } else {
        existed = 1;
        fd = shm_open(shm, O_RDWR, 0);
    }
    e = fd < 0 ? NULL : calloc(1, sizeof *e);
    if (e) e->word = mmap(NULL, 2 * sizeof(uint32_t), PROT_READ | PROT_WRITE, MAP_SHARED, fd, 0);
    if (fd >= 0) close(fd);
    if (!e || e->word == MAP_FAILED) {
        pthread_mutex_unlock(&lock);
        free(e);
        SetLastError(2);
        return 0;
    }
    if (existed) manual = e->word[1]; else e->word[1] = manual;
    strcpy(e->name, shm);
    e->h = mono_event(manual, initial);
    e->seen = e->mine = __atomic_load_n(e->word, __ATOMIC_ACQUIRE);
    e->next = events;
    events = e;
    pthread_create(&t, NULL, bridge, e);
    pthread_detach(t);
    pthread_mutex_unlock(&lock);
    SetLastError(existed && create ? 183 : 0);
    return duplicate(e->h);
}

intptr_t CreateEvent(void *sa, int manual, int initial, const char *name)
{
    if (name && *name) return named_event(name, 1, manual, initial);
    SetLastError(0);
    return mono_event(manual, initial);
}
intptr_t CreateEventA(void *sa, int m, int i, const char *n) __attribute__((alias("CreateEvent")));

intptr_t OpenEvent(uint32_t access, int inherit, const char *name)
{
    if (name && *name) return named_event(name, 0, 0, 0);
    SetLastError(2);
    return 0;
}
intptr_t OpenEventA(uint32_t a, int i, const char *n) __attribute__((alias("OpenEvent")));

static int signal_event(intptr_t h, int set)
{
    struct ev *e;
    int r = mono_signal(h, set);
    pthread_mutex_lock(&lock);
    for (e = events; e && e->h != h; e = e->next) ;
    if (e) {
        uint32_t old = __atomic_load_n(e->word, __ATOMIC_ACQUIRE), w;
        do {
            w = ((old + 2) & ~1u) | (set ? 1 : 0);
            __atomic_store_n(&e->mine, w, __ATOMIC_RELEASE);
        } while (!__atomic_compare_exchange_n(e->word, &old, w, 0, __ATOMIC_ACQ_REL, __ATOMIC_ACQUIRE));
        syscall(SYS_futex, e->word, FUTEX_WAKE, 0x7fffffff, NULL, NULL, 0);
    }
    pthread_mutex_unlock(&lock);
    return r;
}
int SetEvent(intptr_t h) { return signal_event(h, 1); }
int ResetEvent(intptr_t h) { return signal_event(h, 0); }

/* ---- semaphores (process-local) ---- */
intptr_t CreateSemaphore(void *sa, int32_t initial, int32_t max, const char *name)
{
    int32_t err = 0;
    void *args[] = { &initial, &max, NULL, &err };
    intptr_t *h = call(&m_sem_create, args);
    SetLastError(0);
    return h ? *h : 0;
}
intptr_t CreateSemaphoreA(void *sa, int32_t i, int32_t m, const char *n) __attribute__((alias("CreateSemaphore")));

int ReleaseSemaphore(intptr_t h, int32_t count, int32_t *previous)
{
    int32_t prev = 0;
    void *args[] = { &h, &count, &prev };
    uint8_t *ok = call(&m_sem_release, args);
    if (previous) *previous = prev;
    return ok && *ok;
}

/* ---- waits on Mono handles ---- */
int32_t WaitForMultipleObjects(uint32_t n, intptr_t *handles, int all, uint32_t timeout)
{
    int32_t count = (int32_t)n, ms = (int32_t)timeout;   /* INFINITE -> -1 */
    uint8_t wait_all = all != 0;
    void *args[] = { handles, &count, &wait_all, &ms };   /* a pointer argument goes as itself */
    int32_t *r = call(&m_wait, args);
    return r ? *r : -1;                                   /* WAIT_FAILED */
}

int32_t WaitForSingleObject(intptr_t h, uint32_t timeout)
{
    return WaitForMultipleObjects(1, &h, 0, timeout);
}
