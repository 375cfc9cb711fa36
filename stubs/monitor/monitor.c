/*
 * monitor.c - stand-in for the Windows scan engine monitor.dll, built as libmonitor.so
 * and reached from the service's "monitor.dll" Declares through a Mono dllmap.
 *
 * A small signature scanner. LoadEngine(folder) reads the definitions file
 * monitor.def from the engine (program) folder; ReLoad reads it again; Update(path1,
 * path2) merges the definitions at those paths into it and reloads. ScanFile and
 * ScanFileAction look for each signature's bytes anywhere in a file: each signature
 * found is an alert (GetScanAlert/Name/Thread, numbered from 0); actions 3 (disinfect)
 * and 5 (delete) delete a detected file, as a match cannot be cleaned out. LoadMonitor
 * polls the zone folders (AddListZone) for new or changed files, blocking its caller
 * until UnLoadMonitor; each detection is an alert for AskAlerts/GetMonitorAlert/
 * GetAlertName/GetAlertThread (numbered from 1).
 *
 * monitor.def is plain text; lines starting with '#' are comments:
 *   DATE yyyyMMddHHmm                   first line: time of the definitions
 *   <name> <threat type> <hex bytes>    one signature per line (type 1 = virus, ...)
 *
 * Strings come in as UTF-8 (Mono passes a Declare's ByVal String so) and go out as UTF-16 into the StringBuilders; file names are UTF-8, and
 * a '\' in a path that does not exist is read as '/'. The name getters fill the
 * caller's StringBuilder (capacity 1024) and return the length. ScanFileStruct (16
 * bytes) and AlertaStruct (28) are returned by value per the x86-64 SysV ABI, as
 * Mono's marshaller expects.
 */
#define _GNU_SOURCE
#include <dirent.h>
#include <errno.h>
#include <limits.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <time.h>
#include <unistd.h>

#define DEFS_NAME "monitor.def"
#define SB_CAP 1024            /* characters the service's StringBuilder holds */
#define MAX_PAT 4096           /* longest signature, in bytes */
#define CHUNK (1 << 20)        /* bytes read at a time while scanning */
#define NBUCKET 4096
#define LOCK() pthread_mutex_lock(&mu)
#define UNLOCK() pthread_mutex_unlock(&mu)
#define RDLOCK() pthread_rwlock_rdlock(&defs_lock)
#define WRLOCK() pthread_rwlock_wrlock(&defs_lock)
#define RWUNLOCK() pthread_rwlock_unlock(&defs_lock)

typedef uint16_t wchar16;
typedef struct { int scanStatus, threatType, alertas, objecttype; } ScanFileStruct;
typedef struct { int lenObjectstr, lenThreadstr, ThreadType, objecttype, ScanResult, objectX, ThreadInfo; } AlertaStruct;

enum { RES_NONE = 0, RES_FOUND = 6, RES_DELETED = 8, RES_DELETE_FAILED = 11, RES_ERROR = 13 };
enum { ACT_DISINFECT = 3, ACT_DELETE = 5 };

typedef struct { char *name; int type; unsigned char *pat; size_t len; } Sig;
typedef struct { char date[13]; Sig *v; int n; size_t maxlen; } Defs;
typedef struct { char *name, *thread; int type, result; } Alert;
typedef struct { Alert *v; int n, cap; } Alerts;
typedef struct { off_t size; struct timespec m, c; } Stamp;
typedef struct Seen { struct Seen *next; char *path; Stamp stamp; } Seen;

static pthread_rwlock_t defs_lock = PTHREAD_RWLOCK_INITIALIZER;
static Defs *defs;                     /* NULL while no engine is loaded */
static pthread_mutex_t mu = PTHREAD_MUTEX_INITIALIZER;   /* guards all below */
static pthread_cond_t mon_cv = PTHREAD_COND_INITIALIZER;
static char defs_file[PATH_MAX];       /* the monitor.def LoadEngine was pointed at */
static Alerts scan_alerts, mon_alerts;
static char **zones;
static int nzones, archives, guiid, mon_running, mon_stop, mon_total;
static Seen *seen[NBUCKET];            /* monitor thread only */

/* ---- strings ---- */

/* Mono hands a VB Declare's ByVal String over as UTF-8 (VBByRefStr), Unicode or not;
   the engine keeps its own copy. */
static char *copy_arg(const char *s)
{
    return strdup(s ? s : "");
}

/* Writes s as UTF-16 into out (cap units, NUL included) and returns the units
   written; with out NULL it only counts. */
static int put_utf16(const char *s, wchar16 *out, int cap)
{
    const unsigned char *p = (const unsigned char *)s;
    int o = 0;
    while (*p) {
        uint32_t c = *p++;
        int more = 0;
        if (c < 0x80) ;
        else if (c >= 0xC2 && c < 0xE0) { c &= 0x1F; more = 1; }
        else if (c >= 0xE0 && c < 0xF0) { c &= 0x0F; more = 2; }
        else if (c >= 0xF0 && c < 0xF5) { c &= 0x07; more = 3; }
        else c = 0xFFFD;
        for (; more; more--) {
            if ((*p & 0xC0) != 0x80) { c = 0xFFFD; break; }
            c = c << 6 | (*p++ & 0x3F);
        }
        int need = c >= 0x10000 ? 2 : 1;
        if (o + need >= cap) break;
        if (out && need == 2) { out[o] = 0xD800 | (c - 0x10000) >> 10; out[o + 1] = 0xDC00 | (c & 0x3FF); }
        else if (out) out[o] = c;
        o += need;
    }
    if (out) out[o] = 0;
    return o;
}

static void fix_path(char *p)
{
    struct stat st;
    if (lstat(p, &st) != 0)
        for (; *p; p++) if (*p == '\\') *p = '/';
}

/* ---- definitions ---- */

static void free_defs(Defs *d)
{
    for (int i = 0; d && i < d->n; i++) { free(d->v[i].name); free(d->v[i].pat); }
    if (d) free(d->v);
    free(d);
}

static void add_sig(Defs *d, const char *name, int type, const unsigned char *pat, size_t len)
{
    for (int i = 0; i < d->n; i++) if (!strcmp(d->v[i].name, name)) return;
    d->v = realloc(d->v, (d->n + 1) * sizeof *d->v);
    d->v[d->n++] = (Sig){ strdup(name), type, memcpy(malloc(len), pat, len), len };
    if (len > d->maxlen) d->maxlen = len;
}

static int valid_date(const char *s)
{
    int y, mo, d, h, mi;
    if (strlen(s) != 12 || strspn(s, "0123456789") != 12) return 0;
    sscanf(s, "%4d%2d%2d%2d%2d", &y, &mo, &d, &h, &mi);
    return mo >= 1 && mo <= 12 && d >= 1 && d <= 31 && h < 24 && mi < 60;
}

/* 0 read, 1 cannot be read, 2 not a valid definitions file */
static int parse_defs(const char *file, Defs **out)
{
    char line[2 * MAX_PAT + 512], name[128];
    unsigned char pat[MAX_PAT];
    int rc = 0, type, off;
    FILE *f = fopen(file, "r");
    if (!f) return 1;
    Defs *d = calloc(1, sizeof *d);
    while (!rc && fgets(line, sizeof line, f)) {
        char *s = line + strspn(line, " \t"), *e = s + strlen(s);
        if (!strchr(line, '\n') && !feof(f)) rc = 2;          /* line too long */
        while (e > s && strchr(" \t\r\n", e[-1])) *--e = 0;
        if (rc || !*s || *s == '#') continue;
        if (!d->date[0]) {                                      /* header */
            if (strncmp(s, "DATE", 4) || !valid_date(s + 4 + strspn(s + 4, " \t"))) rc = 2;
            else strcpy(d->date, s + 4 + strspn(s + 4, " \t"));
            continue;
        }
        if (sscanf(s, "%127s %d %n", name, &type, &off) != 2 || type < 0) { rc = 2; continue; }
        size_t len = 0;
        int nib = -1;
        for (s += off; *s && !rc; s++) {
            int v = *s >= '0' && *s <= '9' ? *s - '0' : *s >= 'A' && *s <= 'F' ? *s - 'A' + 10
                  : *s >= 'a' && *s <= 'f' ? *s - 'a' + 10 : *s == ' ' || *s == '\t' ? -1 : -2;
            if (v == -2 || (v >= 0 && nib >= 0 && len == MAX_PAT)) rc = 2;
            else if (v >= 0 && nib < 0) nib = v;
            else if (v >= 0) { pat[len++] = nib << 4 | v; nib = -1; }
        }
        if (rc || nib >= 0 || !len) rc = 2;
        else add_sig(d, name, type, pat, len);
    }
    fclose(f);
    if (!rc && !d->date[0]) rc = 2;
    if (rc) free_defs(d); else *out = d;
    return rc;
}

static int write_defs(const char *file, const Defs *d)
{
    char tmp[PATH_MAX + 8];
    snprintf(tmp, sizeof tmp, "%s.new", file);
    FILE *f = fopen(tmp, "w");
    if (!f) return 3;
    fprintf(f, "# Signature definitions: name, threat type, bytes in hex\nDATE %s\n", d->date);
    for (int i = 0; i < d->n; i++) {
        fprintf(f, "%s %d ", d->v[i].name, d->v[i].type);
        for (size_t j = 0; j < d->v[i].len; j++) fprintf(f, "%02X", d->v[i].pat[j]);
        fputc('\n', f);
    }
    int bad = ferror(f);
    if (!fclose(f) && !bad && !rename(tmp, file)) return 0;
    unlink(tmp);
    return 3;
}

/* A folder stands for its monitor.def; an existing file is the definitions file. */
static int defs_path(char *path, char *file)
{
    struct stat st;
    fix_path(path);
    if (!*path || stat(path, &st)) return 1;
    snprintf(file, PATH_MAX, S_ISDIR(st.st_mode) ? "%s/" DEFS_NAME : "%s", path);
    return 0;
}

static int load_from(const char *file)
{
    Defs *d;
    int rc = parse_defs(file, &d);
    if (rc) return rc;                  /* what was loaded stays loaded */
    WRLOCK(); free_defs(defs); defs = d; RWUNLOCK();
    return 0;
}

/* ---- scanning ---- */

/* Marks in hit[] each signature found in the file; -1 when it cannot be read. */
static int scan_bytes(const char *path, const Defs *d, unsigned char *hit)
{
    struct stat st;
    FILE *f = stat(path, &st) || !S_ISREG(st.st_mode) ? NULL : fopen(path, "rb");
    if (!f) return -1;
    size_t keep = d->maxlen ? d->maxlen - 1 : 0, have = 0, n;
    unsigned char *buf = malloc(CHUNK + keep);
    while ((n = fread(buf + have, 1, CHUNK, f)) > 0) {
        have += n;
        for (int i = 0; i < d->n; i++)
            if (!hit[i] && memmem(buf, have, d->v[i].pat, d->v[i].len)) hit[i] = 1;
        size_t k = have < keep ? have : keep;   /* a match may straddle two reads */
        memmove(buf, buf + have - k, k);
        have = k;
    }
    int rc = ferror(f) ? -1 : 0;
    fclose(f);
    free(buf);
    return rc;
}

/* Scans one file; each signature found becomes an alert in *a named `shown`. */
static ScanFileStruct scan_into(const char *shown, const char *path, int del, Alerts *a)
{
    ScanFileStruct r = { RES_ERROR, 0, 0, 0 };
    RDLOCK();
    unsigned char *hit = defs ? calloc(defs->n + 1, 1) : NULL;
    if (hit && scan_bytes(path, defs, hit) == 0) {
        r.scanStatus = RES_NONE;
        for (int i = 0; i < defs->n; i++)
            if (hit[i] && !r.alertas++) r.threatType = defs->v[i].type;
        if (r.alertas) {
            r.scanStatus = !del ? RES_FOUND : unlink(path) == 0 ? RES_DELETED : RES_DELETE_FAILED;
            LOCK();
            for (int i = 0; i < defs->n; i++) {
                if (!hit[i]) continue;
                if (a->n == a->cap) a->v = realloc(a->v, (a->cap = a->cap ? a->cap * 2 : 16) * sizeof *a->v);
                a->v[a->n++] = (Alert){ strdup(shown), strdup(defs->v[i].name), defs->v[i].type, r.scanStatus };
            }
            UNLOCK();
        }
    }
    free(hit);
    RWUNLOCK();
    return r;
}

static AlertaStruct alert_at(Alerts *a, int i)
{
    AlertaStruct r = { 0 };             /* objecttype 0: always a file */
    LOCK();
    if (i >= 0 && i < a->n) {
        r.lenObjectstr = put_utf16(a->v[i].name, NULL, INT_MAX);
        r.lenThreadstr = put_utf16(a->v[i].thread, NULL, INT_MAX);
        r.ThreadType = a->v[i].type;
        r.ScanResult = a->v[i].result;
    }
    UNLOCK();
    return r;
}

static int alert_str(Alerts *a, int i, int thread, wchar16 *out)
{
    if (!out) return 0;
    LOCK();
    int n = put_utf16(i < 0 || i >= a->n ? "" : thread ? a->v[i].thread : a->v[i].name, out, SB_CAP);
    UNLOCK();
    return n;
}

/* ---- monitor ---- */

/* True when the file is new or changed since it was last seen; `baseline` only records it. */
static int changed(const char *p, const struct stat *st, int baseline)
{
    unsigned h = 2166136261u;
    for (const char *c = p; *c; c++) h = (h ^ (unsigned char)*c) * 16777619u;
    Seen **b = &seen[h % NBUCKET], *e;
    Stamp now = { st->st_size, st->st_mtim, st->st_ctim };
    for (e = *b; e && strcmp(e->path, p); e = e->next) ;
    if (e && !memcmp(&e->stamp, &now, sizeof now)) return 0;
    if (!e) { e = calloc(1, sizeof *e); e->path = strdup(p); e->next = *b; *b = e; }
    e->stamp = now;
    return !baseline;
}

static void walk(const char *p, int depth, int baseline)
{
    struct stat st;
    if (__atomic_load_n(&mon_stop, __ATOMIC_SEQ_CST) || lstat(p, &st)) return;
    if (S_ISREG(st.st_mode) && changed(p, &st, baseline)) {
        if (scan_into(p, p, 0, &mon_alerts).scanStatus != RES_ERROR) __atomic_add_fetch(&mon_total, 1, __ATOMIC_SEQ_CST);
    } else if (S_ISDIR(st.st_mode) && depth < 32) {
        DIR *d = opendir(p);
        struct dirent *e;
        while (d && (e = readdir(d))) {
            if (!strcmp(e->d_name, ".") || !strcmp(e->d_name, "..")) continue;
            char *c = malloc(strlen(p) + strlen(e->d_name) + 2);
            sprintf(c, "%s%s%s", p, strcmp(p, "/") ? "/" : "", e->d_name);
            walk(c, depth + 1, baseline);
            free(c);
        }
        if (d) closedir(d);
    }
}

/* ---- exports ---- */

/* 0 loaded, 1 folder or monitor.def missing/unreadable, 2 not a valid definitions file */
int LoadEngine(const char *path)
{
    char *p = copy_arg(path), file[PATH_MAX];
    int rc = defs_path(p, file);
    free(p);
    if (rc) return rc;
    LOCK(); strcpy(defs_file, file); UNLOCK();
    return load_from(file);
}

int ReLoad(void)
{
    char file[PATH_MAX];
    LOCK(); strcpy(file, defs_file); UNLOCK();
    return file[0] ? load_from(file) : 1;
}

int UnLoadEngine(void) { WRLOCK(); free_defs(defs); defs = NULL; RWUNLOCK(); return 0; }
int GetSigns(void) { RDLOCK(); int n = defs ? defs->n : 0; RWUNLOCK(); return n; }
static int loaded(void) { RDLOCK(); int on = defs != NULL; RWUNLOCK(); return on; }

int GetLastUpdateW(wchar16 *out)       /* yyyyMMddHHmm */
{
    if (!out) return 0;
    RDLOCK(); int n = put_utf16(defs ? defs->date : "", out, SB_CAP); RWUNLOCK();
    return n;
}

/* Merges the definitions at both paths (folder or file; an empty path is skipped)
   into the engine's monitor.def and reloads. 0 done, 1 a path is missing or both
   are empty, 2 bad definitions, 3 cannot write, 4 LoadEngine never named a folder. */
int Update(const char *path1, const char *path2)
{
    const char *src[2] = { path1, path2 };
    char target[PATH_MAX], file[PATH_MAX];
    int rc = 0, given = 0;
    LOCK(); strcpy(target, defs_file); UNLOCK();
    if (!target[0]) return 4;
    Defs *m = calloc(1, sizeof *m), *d;
    for (int k = 0; k < 2 && !rc; k++) {
        char *p = copy_arg(src[k]);
        if (*p && ++given && !(rc = defs_path(p, file)) && !(rc = parse_defs(file, &d))) {
            if (strcmp(d->date, m->date) > 0) strcpy(m->date, d->date);
            for (int i = 0; i < d->n; i++) add_sig(m, d->v[i].name, d->v[i].type, d->v[i].pat, d->v[i].len);
            free_defs(d);
        }
        free(p);
    }
    if (!rc && !given) rc = 1;
    if (!rc) rc = write_defs(target, m);
    free_defs(m);
    return rc ? rc : load_from(target);
}

ScanFileStruct ScanFileAction(const char *name, int action)
{
    char *shown = copy_arg(name), *path = strdup(shown);
    fix_path(path);
    LOCK();
    for (int i = 0; i < scan_alerts.n; i++) { free(scan_alerts.v[i].name); free(scan_alerts.v[i].thread); }
    scan_alerts.n = 0;
    UNLOCK();
    ScanFileStruct r = scan_into(shown, path, action == ACT_DISINFECT || action == ACT_DELETE, &scan_alerts);
    free(shown);
    free(path);
    return r;
}

ScanFileStruct ScanFile(const char *val) { return ScanFileAction(val, 0); }
AlertaStruct GetScanAlert(int i) { return alert_at(&scan_alerts, i); }
int GetScanName(int i, wchar16 *out) { return alert_str(&scan_alerts, i, 0, out); }
int GetScanThread(int i, wchar16 *out) { return alert_str(&scan_alerts, i, 1, out); }
AlertaStruct GetMonitorAlert(int n) { return alert_at(&mon_alerts, n - 1); }
int GetAlertName(int n, wchar16 *out) { return alert_str(&mon_alerts, n - 1, 0, out); }
int GetAlertThread(int n, wchar16 *out) { return alert_str(&mon_alerts, n - 1, 1, out); }
int AskAlerts(void) { LOCK(); int n = mon_alerts.n; UNLOCK(); return n; }
int AskTotal(void) { return __atomic_load_n(&mon_total, __ATOMIC_SEQ_CST); }
int SetArchives(int on) { LOCK(); archives = on; UNLOCK(); return on; }   /* kept only: no archive formats */
int SetGUIID(int id) { LOCK(); guiid = id; UNLOCK(); return id; }

/* Adds each line of val as a zone folder: 1 added, 0 all already listed, -1 empty. */
int AddListZone(const char *val)
{
    char *all = copy_arg(val), *save, *z;
    int rc = -1;
    LOCK();
    for (z = strtok_r(all, "\r\n", &save); z; z = strtok_r(NULL, "\r\n", &save)) {
        fix_path(z);
        size_t n = strlen(z);
        while (n > 1 && z[n - 1] == '/') z[--n] = 0;
        int i = 0;
        while (i < nzones && strcmp(zones[i], z)) i++;
        if (i < nzones) { if (rc < 0) rc = 0; continue; }
        zones = realloc(zones, (nzones + 1) * sizeof *zones);
        zones[nzones++] = strdup(z);
        rc = 1;
    }
    UNLOCK();
    free(all);
    return rc;
}

/* 1 when the path is a zone or lies inside one, else 0. */
int SearchZone(const char *val)
{
    char *p = copy_arg(val);
    int found = 0;
    fix_path(p);
    LOCK();
    for (int i = 0; i < nzones && !found; i++) {
        size_t n = strlen(zones[i]);
        found = !strncmp(p, zones[i], n) && (!p[n] || p[n] == '/' || !strcmp(zones[i], "/"));
    }
    UNLOCK();
    free(p);
    return found;
}

/* Watches the zones until UnLoadMonitor, blocking the caller (the service runs it
   in a worker, whose end it reports). Files present when a zone is first walked are
   only recorded; new or changed ones are scanned, every second.
   0 after UnLoadMonitor, 1 no engine loaded, 2 already watching. */
int LoadMonitor(void)
{
    if (!loaded()) return 1;
    LOCK();
    if (mon_running) { UNLOCK(); return 2; }
    mon_running = 1;
    __atomic_store_n(&mon_stop, 0, __ATOMIC_SEQ_CST);
    for (int walked = 0; !mon_stop; ) {
        int n = nzones;
        char **z = malloc((n + 1) * sizeof *z);
        for (int i = 0; i < n; i++) z[i] = strdup(zones[i]);
        UNLOCK();
        for (int i = 0; i < n; i++) { walk(z[i], 0, i >= walked); free(z[i]); }
        free(z);
        walked = n;
        struct timespec t;
        clock_gettime(CLOCK_REALTIME, &t);
        t.tv_sec += 1;
        LOCK();
        while (!mon_stop && pthread_cond_timedwait(&mon_cv, &mu, &t) != ETIMEDOUT) ;
    }
    mon_running = 0;
    pthread_cond_broadcast(&mon_cv);
    UNLOCK();
    for (int i = 0; i < NBUCKET; i++)
        for (Seen *e = seen[i], *next; e; e = next) { next = e->next; free(e->path); free(e); }
    memset(seen, 0, sizeof seen);
    return 0;
}

/* Stops LoadMonitor and waits (up to 5 s) for it to return. 0 stopped, 1 was not on. */
int UnLoadMonitor(void)
{
    struct timespec t;
    clock_gettime(CLOCK_REALTIME, &t);
    t.tv_sec += 5;
    LOCK();
    int was = mon_running;
    __atomic_store_n(&mon_stop, 1, __ATOMIC_SEQ_CST);
    pthread_cond_broadcast(&mon_cv);
    while (mon_running && pthread_cond_timedwait(&mon_cv, &mu, &t) != ETIMEDOUT) ;
    UNLOCK();
    return was ? 0 : 1;
}
