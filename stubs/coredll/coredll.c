/*
 * STAND-IN for the Windows CE / Windows Mobile device OS's native libraries coredll.dll and
 * aygshell.dll, which TeltaLio (src/TeltaLio) calls through Declare / DllImport. Those DLLs only
 * exist on the Symbol handheld; this small Linux library (libcoredll.so, loaded by Mono through
 * the <dllmap> entries in src/app.config) answers exactly the entry points the program calls, and
 * does plain real work on this machine instead:
 *
 *   CreateMutex, ReleaseMutex        named mutex seen by other processes (lock file + flock under
 *                                    $COREDLL_OBJDIR, default /tmp/coredll-<uid>); an existing
 *                                    name gives last error 183 (ERROR_ALREADY_EXISTS); the claim
 *                                    vanishes when its last handle is closed or the process dies.
 *                                    The lock file holds the pid of the process that created it.
 *   CloseHandle, CloseMsgQueue       free a handle
 *   CreateEvent, EventModify,        events, point-to-point message queues and waits that really
 *   CreateMsgQueue, ReadMsgQueue,    block and signal (one pthread mutex + condition variable).
 *   WaitForSingleObject              Named events/queues are shared inside this process.
 *   RequestPowerNotifications,       power notifications: SIGUSR1 sent to the process posts a
 *   StopPowerNotifications           suspend broadcast, SIGUSR2 a resume, to each queue registered
 *                                    (layout: POWER_BROADCAST, see post_power_broadcast below).
 *   PowerPolicyNotify                no power manager: the notice is accepted (TRUE)
 *   SystemParametersInfo             SPI_GETOEMINFO: maker/model from DMI (or device tree), else
 *                                    FALSE
 *   GlobalMemoryStatus,              memory figures of this machine (/proc/meminfo, /proc/self)
 *   GetSystemMemoryDivision
 *   GetDiskFreeSpaceEx               disk figures from statvfs() of the path (\ -> /, and letter
 *                                    case resolved like MONO_IOMAP does)
 *   KernelIoControl                  IOCTL_HAL_GET_DEVICEID: DEVICE_ID built from /etc/machine-id
 *   RegOpenKeyEx, RegQueryValueEx,   an empty registry: only the root keys exist, with nothing in
 *   RegCloseKey                      them (open of any subkey fails with ERROR_FILE_NOT_FOUND)
 *   FindWindow, SetForegroundWindow, no other windows (FindWindow gives 0); the rest are
 *   GetWindowLong, SetWindowLong,    no-ops that succeed (window longs are remembered per hwnd)
 *   SHRecognizeGesture (aygshell)    no stylus to track: never a tap-and-hold gesture (0)
 *
 * Last error: Mono's Marshal.GetLastWin32Error on Linux reads errno right after a call whose
 * declaration has SetLastError (every VB Declare has it), so each entry point leaves its Win32
 * error code in errno as its very last action.
 *
 * Strings arrive as char* (UTF-8): VB Declare without Unicode/Auto, and DllImport without CharSet,
 * marshal as Ansi; FindWindow's arrive as UTF-16, as its DllImport asks. Handles are small 32-bit
 * values (callers keep them in Int32 or IntPtr).
 * Set COREDLL_TRACE=1 in the environment to log calls to stderr.
 */
#define _GNU_SOURCE
#include <dirent.h>
#include <errno.h>
#include <fcntl.h>
#include <pthread.h>
#include <signal.h>
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/file.h>
#include <sys/resource.h>
#include <sys/stat.h>
#include <sys/statvfs.h>
#include <sys/types.h>
#include <time.h>
#include <unistd.h>

#define EXPORT __attribute__((visibility("default")))

typedef int BOOL;
typedef uint32_t DWORD;
#define TRUE 1
#define FALSE 0

/* Win32 error codes */
#define ERROR_SUCCESS 0
#define ERROR_FILE_NOT_FOUND 2
#define ERROR_PATH_NOT_FOUND 3
#define ERROR_ACCESS_DENIED 5
#define ERROR_INVALID_HANDLE 6
#define ERROR_NOT_ENOUGH_MEMORY 8
#define ERROR_NOT_SUPPORTED 50
#define ERROR_INVALID_PARAMETER 87
#define ERROR_INSUFFICIENT_BUFFER 122
#define ERROR_ALREADY_EXISTS 183
#define ERROR_NOT_OWNER 288
#define ERROR_TIMEOUT 1460

#define WAIT_OBJECT_0 0u
#define WAIT_TIMEOUT 0x102u
#define WAIT_FAILED 0xFFFFFFFFu
#define INFINITE 0xFFFFFFFFu

#define EVENT_PULSE 1
#define EVENT_RESET 2
#define EVENT_SET 3

#define IOCTL_HAL_GET_DEVICEID 0x01010054u

/* pm.h */
#define PBT_TRANSITION 0x00000001u
#define PBT_RESUME 0x00000002u
#define POWER_NOTIFY_ALL 0xFFFFFFFFu
#define POWER_STATE_ON 0x00010000u
#define POWER_STATE_SUSPEND 0x00200000u

static int g_trace;
static void trace(const char *fmt, ...)
{
    if (!g_trace)
        return;
    int saved = errno;
    va_list ap;
    va_start(ap, fmt);
    fprintf(stderr, "[coredll] ");
    vfprintf(stderr, fmt, ap);
    fputc('\n', stderr);
    va_end(ap);
    errno = saved;
}

/* The Win32 "last error" of the calling thread, handed to Mono through errno. */
static void set_err(DWORD code) { errno = (int)code; }

/* ------------------------------------------------------------------------------------------ */
/* Kernel objects and handles                                                                 */
/* ------------------------------------------------------------------------------------------ */

static pthread_mutex_t g_lock = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t g_cond; /* broadcast on every state change; waiters re-check */

enum obj_type { OBJ_FREE = 0, OBJ_EVENT, OBJ_MUTEX, OBJ_QUEUE, OBJ_NOTIFY };

typedef struct event {
    char *name;
    int manual_reset;
    int signaled;
    unsigned long pulse_gen; /* manual-reset pulse: releases the waiters present at the pulse */
    int waiters;
    struct event *next;
} event_t;

typedef struct cmutex {
    char *name;
    int lock_fd; /* shared flock held while this process has the named mutex open, or -1 */
    pthread_t owner;
    int owned;
    unsigned recursion;
    struct cmutex *next;
} cmutex_t;

typedef struct qmsg {
    struct qmsg *next;
    DWORD flags;
    DWORD size;
    unsigned char data[];
} qmsg_t;

typedef struct msgq {
    char *name;
    DWORD max_messages; /* 0 = no limit */
    DWORD max_size;
    DWORD count;
    qmsg_t *head, *tail;
    struct msgq *next;
} msgq_t;

typedef struct notify {
    msgq_t *queue;
    DWORD mask;
    int active;
} notify_t;

typedef struct {
    int type;
    void *obj;
    int read_access; /* queues: 1 = reader handle, 0 = writer handle */
} hentry_t;

#define HANDLE_BASE 0x1000u
static hentry_t *g_handles;
static size_t g_nhandles, g_caphandles;

static event_t *g_events;
static cmutex_t *g_mutexes;
static msgq_t *g_queues;

/* A handle stays valid until CloseHandle / CloseMsgQueue or the end of the process. */
static DWORD new_handle(int type, void *obj, int read_access)
{
    if (g_nhandles == g_caphandles) {
        size_t cap = g_caphandles ? g_caphandles * 2 : 64;
        hentry_t *n = realloc(g_handles, cap * sizeof *n);
        if (!n)
            return 0;
        g_handles = n;
        g_caphandles = cap;
    }
    g_handles[g_nhandles].type = type;
    g_handles[g_nhandles].obj = obj;
    g_handles[g_nhandles].read_access = read_access;
    return HANDLE_BASE + 4u * (DWORD)g_nhandles++;
}

static hentry_t *lookup(DWORD h)
{
    if (h < HANDLE_BASE || (h - HANDLE_BASE) % 4u)
        return NULL;
    size_t i = (h - HANDLE_BASE) / 4u;
    if (i >= g_nhandles || g_handles[i].type == OBJ_FREE)
        return NULL;
    return &g_handles[i];
}

static void now_mono(struct timespec *ts) { clock_gettime(CLOCK_MONOTONIC, ts); }

static void deadline_after(struct timespec *ts, DWORD ms)
{
    now_mono(ts);
    ts->tv_sec += ms / 1000u;
    ts->tv_nsec += (long)(ms % 1000u) * 1000000L;
    if (ts->tv_nsec >= 1000000000L) {
        ts->tv_sec++;
        ts->tv_nsec -= 1000000000L;
    }
}

/* Wait on g_cond (g_lock held). Returns 0 when woken, ETIMEDOUT when the deadline passed. */
static int cond_wait(DWORD ms, const struct timespec *deadline)
{
    if (ms == INFINITE)
        return pthread_cond_wait(&g_cond, &g_lock);
    return pthread_cond_timedwait(&g_cond, &g_lock, deadline);
}

static char *dupname(const char *name) { return (name && *name) ? strdup(name) : NULL; }

/* ------------------------------------------------------------------------------------------ */
/* Power notifications: SIGUSR1 = suspend, SIGUSR2 = resume                                   */
/* ------------------------------------------------------------------------------------------ */

static notify_t **g_notifies;
static size_t g_nnotifies, g_capnotifies;
static int g_sigpipe[2] = {-1, -1};

static int queue_post(msgq_t *q, const void *data, DWORD size, DWORD flags)
{
    if (q->max_size && size > q->max_size)
        return ERROR_INSUFFICIENT_BUFFER;
    if (q->max_messages && q->count >= q->max_messages)
        return ERROR_TIMEOUT; /* full: the power manager writes with a zero timeout */
    qmsg_t *m = malloc(sizeof *m + size);
    if (!m)
        return ERROR_NOT_ENOUGH_MEMORY;
    m->next = NULL;
    m->flags = flags;
    m->size = size;
    memcpy(m->data, data, size);
    if (q->tail)
        q->tail->next = m;
    else
        q->head = m;
    q->tail = m;
    q->count++;
    pthread_cond_broadcast(&g_cond);
    return 0;
}

/*
 * POWER_BROADCAST as the callers (PowerHandler.vb, frmInput3.10.vb, frmParentChild.vb) decode it:
 *   offset 0  DWORD Message   (PBT_TRANSITION, PBT_RESUME ...)
 *   offset 4  DWORD Flags     (POWER_STATE_SUSPEND, POWER_STATE_ON ...)
 *   offset 8  DWORD Length    byte length of the state name that follows, terminator included
 *   offset 12 WCHAR SystemPowerState[]   UTF-16LE name ("suspend", "on")
 * One message per active registration whose mask asks for that message type, as the device's
 * power manager does (two registrations on one queue get two copies).
 */
static void post_power_broadcast(DWORD message, DWORD flags, const char *state)
{
    unsigned char buf[12 + 2 * 32];
    size_t n = state ? strlen(state) : 0;
    DWORD len = state ? (DWORD)(2 * (n + 1)) : 0;
    memcpy(buf + 0, &message, 4);
    memcpy(buf + 4, &flags, 4);
    memcpy(buf + 8, &len, 4);
    for (size_t i = 0; i < n; i++) {
        buf[12 + 2 * i] = (unsigned char)state[i];
        buf[12 + 2 * i + 1] = 0;
    }
    if (state) {
        buf[12 + 2 * n] = 0;
        buf[12 + 2 * n + 1] = 0;
    }
    pthread_mutex_lock(&g_lock);
    int posted = 0;
    for (size_t i = 0; i < g_nnotifies; i++) {
        notify_t *r = g_notifies[i];
        if (!r->active || !(r->mask == POWER_NOTIFY_ALL || (r->mask & message)))
            continue;
        if (queue_post(r->queue, buf, 12 + len, 0) == 0)
            posted++;
    }
    pthread_mutex_unlock(&g_lock);
    trace("power broadcast message=0x%x flags=0x%x state=%s posted to %d queue(s)", message, flags,
          state ? state : "", posted);
}

static void power_signal_handler(int sig)
{
    int saved = errno;
    char c = sig == SIGUSR1 ? 'S' : 'R';
    if (write(g_sigpipe[1], &c, 1) < 0) {
        /* pipe full: the event is dropped */
    }
    errno = saved;
}

static void *power_thread(void *arg)
{
    (void)arg;
    for (;;) {
        char c;
        ssize_t r = read(g_sigpipe[0], &c, 1);
        if (r < 0 && errno == EINTR)
            continue;
        if (r <= 0)
            break;
        if (c == 'S') {
            post_power_broadcast(PBT_TRANSITION, POWER_STATE_SUSPEND, "suspend");
        } else {
            post_power_broadcast(PBT_RESUME, 0, NULL);
            post_power_broadcast(PBT_TRANSITION, POWER_STATE_ON, "on");
        }
    }
    return NULL;
}

__attribute__((constructor)) static void coredll_init(void)
{
    const char *t = getenv("COREDLL_TRACE");
    g_trace = t && *t && strcmp(t, "0") != 0;

    pthread_condattr_t ca;
    pthread_condattr_init(&ca);
    pthread_condattr_setclock(&ca, CLOCK_MONOTONIC);
    pthread_cond_init(&g_cond, &ca);
    pthread_condattr_destroy(&ca);

    if (pipe2(g_sigpipe, O_CLOEXEC) != 0)
        return;
    fcntl(g_sigpipe[1], F_SETFL, fcntl(g_sigpipe[1], F_GETFL) | O_NONBLOCK);

    /* The reader thread runs with every signal blocked; the handlers run on any other thread. */
    sigset_t all, old;
    sigfillset(&all);
    pthread_sigmask(SIG_SETMASK, &all, &old);
    pthread_t th;
    pthread_attr_t ta;
    pthread_attr_init(&ta);
    pthread_attr_setdetachstate(&ta, PTHREAD_CREATE_DETACHED);
    int rc = pthread_create(&th, &ta, power_thread, NULL);
    pthread_attr_destroy(&ta);
    pthread_sigmask(SIG_SETMASK, &old, NULL);
    if (rc != 0)
        return;

    struct sigaction sa;
    memset(&sa, 0, sizeof sa);
    sa.sa_handler = power_signal_handler;
    sa.sa_flags = SA_RESTART;
    sigemptyset(&sa.sa_mask);
    sigaction(SIGUSR1, &sa, NULL);
    sigaction(SIGUSR2, &sa, NULL);
    trace("loaded in pid %d: kill -USR1 %d = suspend, kill -USR2 %d = resume", (int)getpid(),
          (int)getpid(), (int)getpid());
}

/* ------------------------------------------------------------------------------------------ */
/* Mutexes                                                                                    */
/* ------------------------------------------------------------------------------------------ */

static const char *objdir(void)
{
    static char dir[512];
    const char *env = getenv("COREDLL_OBJDIR");
    if (env && *env)
        snprintf(dir, sizeof dir, "%s", env);
    else
        snprintf(dir, sizeof dir, "/tmp/coredll-%u", (unsigned)getuid());
    mkdir(dir, 0700);
    return dir;
}

/*
 * Opens this process's claim on the named mutex: a shared flock on <objdir>/mutex-<name>.lock,
 * until its last handle is closed or the process ends. Sets *existed when
 * some other process already holds the name. The exclusive probe and its conversion to a shared
 * lock happen under <objdir>/.guard so that two processes starting together can't both be first.
 */
static int claim_named_mutex(const char *name, int *existed)
{
    char path[1024], guard[1024];
    const char *dir = objdir();
    char safe[200];
    size_t j = 0;
    for (const char *p = name; *p && j < sizeof safe - 1; p++)
        safe[j++] = (*p == '/' || *p == '\\' || (unsigned char)*p < 32) ? '_' : *p;
    safe[j] = 0;
    snprintf(path, sizeof path, "%s/mutex-%s.lock", dir, safe);
    snprintf(guard, sizeof guard, "%s/.guard", dir);

    *existed = 0;
    int gfd = open(guard, O_RDWR | O_CREAT | O_CLOEXEC, 0600);
    if (gfd >= 0)
        while (flock(gfd, LOCK_EX) != 0 && errno == EINTR) {
        }
    int fd = open(path, O_RDWR | O_CREAT | O_CLOEXEC, 0600);
    if (fd < 0) {
        if (gfd >= 0)
            close(gfd);
        return -1;
    }
    if (flock(fd, LOCK_EX | LOCK_NB) == 0) {
        char pid[32];
        int n = snprintf(pid, sizeof pid, "%d\n", (int)getpid());
        if (ftruncate(fd, 0) == 0 && pwrite(fd, pid, (size_t)n, 0) != n) {
            /* the pid is only informative */
        }
        flock(fd, LOCK_SH);
    } else {
        *existed = 1;
        while (flock(fd, LOCK_SH) != 0 && errno == EINTR) {
        }
    }
    if (gfd >= 0)
        close(gfd); /* releases the guard */
    return fd;
}

EXPORT intptr_t CreateMutex(void *lpMutexAttributes, BOOL bInitialOwner, const char *lpName)
{
    (void)lpMutexAttributes;
    int existed = 0;
    DWORD h = 0;
    pthread_mutex_lock(&g_lock);
    cmutex_t *m = NULL;
    if (lpName && *lpName)
        for (m = g_mutexes; m && strcmp(m->name, lpName) != 0; m = m->next) {
        }
    if (m) {
        existed = 1; /* already open in this process */
    } else {
        m = calloc(1, sizeof *m);
        if (!m)
            goto fail;
        m->lock_fd = -1;
        m->name = dupname(lpName);
        if (m->name) {
            m->lock_fd = claim_named_mutex(m->name, &existed);
            if (m->lock_fd < 0) {
                free(m->name);
                free(m);
                goto fail;
            }
            m->next = g_mutexes;
            g_mutexes = m;
        }
        if (bInitialOwner && !existed) {
            m->owned = 1;
            m->owner = pthread_self();
            m->recursion = 1;
        }
    }
    h = new_handle(OBJ_MUTEX, m, 0);
    pthread_mutex_unlock(&g_lock);
    trace("CreateMutex(%s, owner=%d) -> 0x%x%s", lpName ? lpName : "(null)", bInitialOwner, h,
          existed ? " ERROR_ALREADY_EXISTS" : "");
    set_err(existed ? ERROR_ALREADY_EXISTS : ERROR_SUCCESS);
    return (intptr_t)h;
fail:
    pthread_mutex_unlock(&g_lock);
    set_err(ERROR_ACCESS_DENIED);
    return 0;
}

EXPORT BOOL ReleaseMutex(uint32_t hMutex)
{
    pthread_mutex_lock(&g_lock);
    hentry_t *e = lookup(hMutex);
    if (!e || e->type != OBJ_MUTEX) {
        pthread_mutex_unlock(&g_lock);
        set_err(ERROR_INVALID_HANDLE);
        return FALSE;
    }
    cmutex_t *m = e->obj;
    if (!m->owned || !pthread_equal(m->owner, pthread_self())) {
        pthread_mutex_unlock(&g_lock);
        set_err(ERROR_NOT_OWNER);
        return FALSE;
    }
    if (--m->recursion == 0) {
        m->owned = 0;
        pthread_cond_broadcast(&g_cond);
    }
    pthread_mutex_unlock(&g_lock);
    set_err(ERROR_SUCCESS);
    return TRUE;
}

/* Frees a handle (g_lock held); a named mutex whose last handle goes gives up its claim. */
static BOOL close_handle(DWORD h, int type)
{
    hentry_t *e = lookup(h);
    if (!e || (type && e->type != type)) {
        set_err(ERROR_INVALID_HANDLE);
        return FALSE;
    }
    void *obj = e->obj;
    int was = e->type;
    e->type = OBJ_FREE;
    if (was == OBJ_MUTEX) {
        for (size_t i = 0; i < g_nhandles; i++)
            if (g_handles[i].type == OBJ_MUTEX && g_handles[i].obj == obj)
                return TRUE;
        cmutex_t **pp = &g_mutexes;
        while (*pp && *pp != obj)
            pp = &(*pp)->next;
        if (*pp)
            *pp = ((cmutex_t *)obj)->next;
        if (((cmutex_t *)obj)->lock_fd >= 0)
            close(((cmutex_t *)obj)->lock_fd);
        free(((cmutex_t *)obj)->name);
        free(obj);
    }
    return TRUE;
}

EXPORT BOOL CloseHandle(uint32_t hObject)
{
    pthread_mutex_lock(&g_lock);
    BOOL ok = close_handle(hObject, 0);
    pthread_mutex_unlock(&g_lock);
    trace("CloseHandle(0x%x) -> %d", hObject, ok);
    if (ok)
        set_err(ERROR_SUCCESS);
    return ok;
}

EXPORT BOOL CloseMsgQueue(uint32_t hMsgQ)
{
    pthread_mutex_lock(&g_lock);
    BOOL ok = close_handle(hMsgQ, OBJ_QUEUE);
    pthread_mutex_unlock(&g_lock);
    trace("CloseMsgQueue(0x%x) -> %d", hMsgQ, ok);
    if (ok)
        set_err(ERROR_SUCCESS);
    return ok;
}

/* ------------------------------------------------------------------------------------------ */
/* Events                                                                                     */
/* ------------------------------------------------------------------------------------------ */

EXPORT intptr_t CreateEvent(void *lpEventAttributes, BOOL bManualReset, BOOL bInitialState,
                            const char *lpName)
{
    (void)lpEventAttributes;
    int existed = 0;
    pthread_mutex_lock(&g_lock);
    event_t *ev = NULL;
    if (lpName && *lpName)
        for (ev = g_events; ev && strcmp(ev->name, lpName) != 0; ev = ev->next) {
        }
    if (ev) {
        existed = 1;
    } else {
        ev = calloc(1, sizeof *ev);
        if (!ev) {
            pthread_mutex_unlock(&g_lock);
            set_err(ERROR_NOT_ENOUGH_MEMORY);
            return 0;
        }
        ev->name = dupname(lpName);
        ev->manual_reset = bManualReset != 0;
        ev->signaled = bInitialState != 0;
        if (ev->name) {
            ev->next = g_events;
            g_events = ev;
        }
    }
    DWORD h = new_handle(OBJ_EVENT, ev, 0);
    pthread_mutex_unlock(&g_lock);
    trace("CreateEvent(manual=%d, initial=%d, %s) -> 0x%x", bManualReset, bInitialState,
          lpName ? lpName : "(null)", h);
    set_err(existed ? ERROR_ALREADY_EXISTS : ERROR_SUCCESS);
    return (intptr_t)h;
}

EXPORT BOOL EventModify(uint32_t hEvent, DWORD func)
{
    pthread_mutex_lock(&g_lock);
    hentry_t *e = lookup(hEvent);
    if (!e || e->type != OBJ_EVENT || func < EVENT_PULSE || func > EVENT_SET) {
        pthread_mutex_unlock(&g_lock);
        trace("EventModify(0x%x, %u) -> FALSE", hEvent, func);
        set_err(e && e->type == OBJ_EVENT ? ERROR_INVALID_PARAMETER : ERROR_INVALID_HANDLE);
        return FALSE;
    }
    event_t *ev = e->obj;
    switch (func) {
    case EVENT_SET:
        ev->signaled = 1;
        break;
    case EVENT_RESET:
        ev->signaled = 0;
        break;
    case EVENT_PULSE:
        if (ev->manual_reset) {
            ev->pulse_gen++; /* every thread waiting now is released */
            ev->signaled = 0;
        } else {
            ev->signaled = ev->waiters > 0; /* one waiter takes it; nobody waiting: no effect */
        }
        break;
    }
    pthread_cond_broadcast(&g_cond);
    pthread_mutex_unlock(&g_lock);
    trace("EventModify(0x%x, %u) -> TRUE", hEvent, func);
    set_err(ERROR_SUCCESS);
    return TRUE;
}

/* ------------------------------------------------------------------------------------------ */
/* Message queues                                                                             */
/* ------------------------------------------------------------------------------------------ */

typedef struct {
    DWORD dwSize;
    DWORD dwFlags;
    DWORD dwMaxMessages;
    DWORD cbMaxMessage;
    BOOL bReadAccess;
} MSGQUEUEOPTIONS;

EXPORT intptr_t CreateMsgQueue(const char *lpszName, const MSGQUEUEOPTIONS *lpOptions)
{
    if (!lpOptions || lpOptions->dwSize != sizeof(MSGQUEUEOPTIONS)) {
        set_err(ERROR_INVALID_PARAMETER);
        return 0;
    }
    int existed = 0;
    pthread_mutex_lock(&g_lock);
    msgq_t *q = NULL;
    if (lpszName && *lpszName)
        for (q = g_queues; q && strcmp(q->name, lpszName) != 0; q = q->next) {
        }
    if (q) {
        existed = 1;
    } else {
        q = calloc(1, sizeof *q);
        if (!q) {
            pthread_mutex_unlock(&g_lock);
            set_err(ERROR_NOT_ENOUGH_MEMORY);
            return 0;
        }
        q->name = dupname(lpszName);
        q->max_messages = lpOptions->dwMaxMessages;
        q->max_size = lpOptions->cbMaxMessage;
        if (q->name) {
            q->next = g_queues;
            g_queues = q;
        }
    }
    DWORD h = new_handle(OBJ_QUEUE, q, lpOptions->bReadAccess != 0);
    pthread_mutex_unlock(&g_lock);
    trace("CreateMsgQueue(%s, read=%d) -> 0x%x%s", lpszName ? lpszName : "(null)",
          lpOptions->bReadAccess, h, existed ? " (existing)" : "");
    set_err(existed ? ERROR_ALREADY_EXISTS : ERROR_SUCCESS);
    return (intptr_t)h;
}

EXPORT BOOL ReadMsgQueue(uint32_t hMsgQ, void *lpBuffer, DWORD cbBufferSize,
                         DWORD *lpNumberOfBytesRead, DWORD dwTimeout, DWORD *pdwFlags)
{
    struct timespec deadline;
    if (dwTimeout != INFINITE)
        deadline_after(&deadline, dwTimeout);
    pthread_mutex_lock(&g_lock);
    hentry_t *e = lookup(hMsgQ);
    if (!e || e->type != OBJ_QUEUE) {
        pthread_mutex_unlock(&g_lock);
        set_err(ERROR_INVALID_HANDLE);
        return FALSE;
    }
    if (!e->read_access) {
        pthread_mutex_unlock(&g_lock);
        set_err(ERROR_ACCESS_DENIED);
        return FALSE;
    }
    msgq_t *q = e->obj;
    while (!q->head) {
        if (cond_wait(dwTimeout, &deadline) == ETIMEDOUT && !q->head) {
            pthread_mutex_unlock(&g_lock);
            set_err(ERROR_TIMEOUT);
            return FALSE;
        }
    }
    qmsg_t *m = q->head;
    if (!lpBuffer || m->size > cbBufferSize) {
        if (lpNumberOfBytesRead)
            *lpNumberOfBytesRead = m->size;
        pthread_mutex_unlock(&g_lock);
        set_err(ERROR_INSUFFICIENT_BUFFER);
        return FALSE;
    }
    memcpy(lpBuffer, m->data, m->size);
    if (lpNumberOfBytesRead)
        *lpNumberOfBytesRead = m->size;
    if (pdwFlags)
        *pdwFlags = m->flags;
    q->head = m->next;
    if (!q->head)
        q->tail = NULL;
    q->count--;
    free(m);
    pthread_cond_broadcast(&g_cond); /* room for writers */
    pthread_mutex_unlock(&g_lock);
    set_err(ERROR_SUCCESS);
    return TRUE;
}

EXPORT intptr_t RequestPowerNotifications(uint32_t hMsgQ, DWORD Flags)
{
    pthread_mutex_lock(&g_lock);
    hentry_t *e = lookup(hMsgQ);
    if (!e || e->type != OBJ_QUEUE || Flags == 0) {
        pthread_mutex_unlock(&g_lock);
        set_err(ERROR_INVALID_PARAMETER);
        return 0;
    }
    if (g_nnotifies == g_capnotifies) {
        size_t cap = g_capnotifies ? g_capnotifies * 2 : 16;
        notify_t **n = realloc(g_notifies, cap * sizeof *n);
        if (n) {
            g_notifies = n;
            g_capnotifies = cap;
        }
    }
    notify_t *r = g_nnotifies < g_capnotifies ? calloc(1, sizeof *r) : NULL;
    if (!r) {
        pthread_mutex_unlock(&g_lock);
        set_err(ERROR_NOT_ENOUGH_MEMORY);
        return 0;
    }
    r->queue = e->obj;
    r->mask = Flags;
    r->active = 1;
    g_notifies[g_nnotifies++] = r;
    DWORD h = new_handle(OBJ_NOTIFY, r, 0);
    pthread_mutex_unlock(&g_lock);
    trace("RequestPowerNotifications(0x%x, 0x%x) -> 0x%x", hMsgQ, Flags, h);
    set_err(ERROR_SUCCESS);
    return (intptr_t)h;
}

EXPORT BOOL StopPowerNotifications(uint32_t h)
{
    pthread_mutex_lock(&g_lock);
    hentry_t *e = lookup(h);
    if (!e || e->type != OBJ_NOTIFY || !((notify_t *)e->obj)->active) {
        pthread_mutex_unlock(&g_lock);
        set_err(ERROR_INVALID_HANDLE);
        return FALSE;
    }
    ((notify_t *)e->obj)->active = 0;
    pthread_mutex_unlock(&g_lock);
    trace("StopPowerNotifications(0x%x)", h);
    set_err(ERROR_SUCCESS);
    return TRUE;
}

/* ------------------------------------------------------------------------------------------ */
/* Waiting                                                                                    */
/* ------------------------------------------------------------------------------------------ */

/* Tries to satisfy a wait on e (g_lock held); consumes auto-reset events and takes mutexes. */
static int try_acquire(hentry_t *e, unsigned long start_gen)
{
    switch (e->type) {
    case OBJ_EVENT: {
        event_t *ev = e->obj;
        if (ev->signaled) {
            if (!ev->manual_reset)
                ev->signaled = 0;
            return 1;
        }
        return ev->manual_reset && ev->pulse_gen != start_gen;
    }
    case OBJ_MUTEX: {
        cmutex_t *m = e->obj;
        if (!m->owned) {
            m->owned = 1;
            m->owner = pthread_self();
            m->recursion = 1;
            return 1;
        }
        if (pthread_equal(m->owner, pthread_self())) {
            m->recursion++;
            return 1;
        }
        return 0;
    }
    case OBJ_QUEUE: {
        msgq_t *q = e->obj;
        if (e->read_access)
            return q->head != NULL; /* a reader is signalled while a message waits */
        return q->max_messages == 0 || q->count < q->max_messages; /* a writer while there is room */
    }
    default:
        return 0;
    }
}

EXPORT DWORD WaitForSingleObject(uint32_t hHandle, DWORD dwMilliseconds)
{
    struct timespec deadline;
    if (dwMilliseconds != INFINITE)
        deadline_after(&deadline, dwMilliseconds);
    pthread_mutex_lock(&g_lock);
    hentry_t *e = lookup(hHandle);
    if (!e || e->type == OBJ_NOTIFY) {
        pthread_mutex_unlock(&g_lock);
        set_err(ERROR_INVALID_HANDLE);
        return WAIT_FAILED;
    }
    event_t *ev = e->type == OBJ_EVENT ? e->obj : NULL;
    unsigned long gen = ev ? ev->pulse_gen : 0;
    DWORD result = WAIT_OBJECT_0;
    if (ev)
        ev->waiters++;
    for (int timed_out = 0;;) {
        if (try_acquire(e, gen))
            break;
        if (dwMilliseconds == 0 || timed_out) {
            result = WAIT_TIMEOUT;
            break;
        }
        timed_out = cond_wait(dwMilliseconds, &deadline) == ETIMEDOUT; /* one last check */
    }
    if (ev)
        ev->waiters--;
    pthread_mutex_unlock(&g_lock);
    set_err(ERROR_SUCCESS);
    return result;
}

/* ------------------------------------------------------------------------------------------ */
/* Memory and disk                                                                            */
/* ------------------------------------------------------------------------------------------ */

typedef struct {
    DWORD dwLength;
    DWORD dwMemoryLoad;
    DWORD dwTotalPhys;
    DWORD dwAvailPhys;
    DWORD dwTotalPageFile;
    DWORD dwAvailPageFile;
    DWORD dwTotalVirtual;
    DWORD dwAvailVirtual;
} MEMORYSTATUS;

/* Reads "Key:   1234 kB" lines; returns bytes, or -1 when the key is absent. */
static long long meminfo_value(const char *text, const char *key)
{
    size_t kl = strlen(key);
    for (const char *p = text; p && *p; p = strchr(p, '\n') ? strchr(p, '\n') + 1 : NULL) {
        if (strncmp(p, key, kl) == 0 && p[kl] == ':') {
            long long v = strtoll(p + kl + 1, NULL, 10);
            return strstr(p, " kB") && strstr(p, " kB") < strchr(p, '\n') ? v * 1024 : v;
        }
    }
    return -1;
}

static size_t read_text(const char *path, char *buf, size_t cap)
{
    int fd = open(path, O_RDONLY | O_CLOEXEC);
    if (fd < 0)
        return 0;
    size_t n = 0;
    ssize_t r;
    while (n < cap - 1 && (r = read(fd, buf + n, cap - 1 - n)) > 0)
        n += (size_t)r;
    close(fd);
    buf[n] = 0;
    return n;
}

/* Win32 reports -1 (0xFFFFFFFF) for a figure that does not fit its 32-bit field. */
static DWORD clamp32(long long v)
{
    if (v < 0)
        return 0;
    return v > 0xFFFFFFFFLL ? 0xFFFFFFFFu : (DWORD)v;
}

static int memory_figures(long long *total, long long *avail, long long *swap_total,
                          long long *swap_free)
{
    static char buf[16384];
    if (!read_text("/proc/meminfo", buf, sizeof buf))
        return 0;
    *total = meminfo_value(buf, "MemTotal");
    *avail = meminfo_value(buf, "MemAvailable");
    if (*avail < 0) {
        long long f = meminfo_value(buf, "MemFree"), b = meminfo_value(buf, "Buffers"),
                  c = meminfo_value(buf, "Cached");
        *avail = (f > 0 ? f : 0) + (b > 0 ? b : 0) + (c > 0 ? c : 0);
    }
    *swap_total = meminfo_value(buf, "SwapTotal");
    *swap_free = meminfo_value(buf, "SwapFree");
    if (*swap_total < 0)
        *swap_total = 0;
    if (*swap_free < 0)
        *swap_free = 0;
    return *total > 0;
}

EXPORT int GlobalMemoryStatus(MEMORYSTATUS *ms)
{
    if (!ms)
        return 0;
    long long total = 0, avail = 0, swt = 0, swf = 0;
    memset(ms, 0, sizeof *ms);
    ms->dwLength = sizeof *ms;
    if (memory_figures(&total, &avail, &swt, &swf)) {
        ms->dwMemoryLoad = (DWORD)((total - avail) * 100 / total);
        ms->dwTotalPhys = clamp32(total);
        ms->dwAvailPhys = clamp32(avail);
        /* as on Windows: the commit limit, physical memory plus the paging file (swap) */
        ms->dwTotalPageFile = clamp32(total + swt);
        ms->dwAvailPageFile = clamp32(avail + swf);
    }
    /* the process's user address space and what is not yet mapped in it */
    long long vtotal = (long long)1 << 47;
    if (sizeof(void *) == 4)
        vtotal = (long long)3 << 30;
    struct rlimit rl;
    if (getrlimit(RLIMIT_AS, &rl) == 0 && rl.rlim_cur != RLIM_INFINITY &&
        (long long)rl.rlim_cur < vtotal)
        vtotal = (long long)rl.rlim_cur;
    long long vused = 0;
    char st[8192];
    if (read_text("/proc/self/status", st, sizeof st)) {
        long long v = meminfo_value(st, "VmSize");
        if (v > 0)
            vused = v;
    }
    ms->dwTotalVirtual = clamp32(vtotal);
    ms->dwAvailVirtual = clamp32(vtotal - vused);
    set_err(ERROR_SUCCESS);
    return 1;
}

EXPORT BOOL GetSystemMemoryDivision(DWORD *lpdwStorePages, DWORD *lpdwRamPages,
                                    DWORD *lpdwPageSize)
{
    long long total = 0, avail = 0, swt = 0, swf = 0;
    long page = sysconf(_SC_PAGESIZE);
    if (page <= 0)
        page = 4096;
    if (!memory_figures(&total, &avail, &swt, &swf)) {
        set_err(ERROR_NOT_SUPPORTED);
        return FALSE;
    }
    /* no object store carved out of RAM here: all of it is program memory */
    if (lpdwStorePages)
        *lpdwStorePages = 0;
    if (lpdwRamPages)
        *lpdwRamPages = clamp32(total / page);
    if (lpdwPageSize)
        *lpdwPageSize = (DWORD)page;
    set_err(ERROR_SUCCESS);
    return TRUE;
}

/*
 * Device paths use '\'; letter case is resolved against the directory entries the way MONO_IOMAP
 * does for the program's managed file calls. Returns 0 when the path does not exist.
 */
static int resolve_path(const char *in, char *out, size_t cap)
{
    char tmp[4096];
    size_t n = 0;
    for (const char *p = in; *p && n < sizeof tmp - 1; p++)
        tmp[n++] = *p == '\\' ? '/' : *p;
    tmp[n] = 0;
    if (n == 0)
        snprintf(tmp, sizeof tmp, "/");
    struct stat sb;
    if (stat(tmp, &sb) == 0) {
        snprintf(out, cap, "%s", tmp);
        return 1;
    }
    /* component by component, matching names without regard to case */
    char cur[4096];
    snprintf(cur, sizeof cur, "%s", tmp[0] == '/' ? "/" : ".");
    char *save = NULL;
    for (char *comp = strtok_r(tmp, "/", &save); comp; comp = strtok_r(NULL, "/", &save)) {
        char next[4096];
        const char *sep = strcmp(cur, "/") == 0 ? "" : "/";
        if (strlen(cur) + strlen(comp) + 2 > sizeof next)
            return 0;
        snprintf(next, sizeof next, "%.2047s%s%.2047s", cur, sep, comp);
        if (stat(next, &sb) != 0) {
            DIR *d = opendir(cur);
            struct dirent *de;
            int found = 0;
            while (d && (de = readdir(d))) {
                if (strcasecmp(de->d_name, comp) == 0 &&
                    strlen(cur) + strlen(de->d_name) + 2 <= sizeof next) {
                    snprintf(next, sizeof next, "%.2047s%s%.255s", cur, sep, de->d_name);
                    found = 1;
                    break;
                }
            }
            if (d)
                closedir(d);
            if (!found)
                return 0;
        }
        snprintf(cur, sizeof cur, "%s", next);
    }
    snprintf(out, cap, "%s", cur);
    return 1;
}

EXPORT BOOL GetDiskFreeSpaceEx(const char *lpDirectoryName, uint64_t *lpFreeBytesAvailable,
                               uint64_t *lpTotalNumberOfBytes, uint64_t *lpTotalNumberOfFreeBytes)
{
    char path[4096];
    struct statvfs vs;
    if (!resolve_path(lpDirectoryName ? lpDirectoryName : "/", path, sizeof path)) {
        trace("GetDiskFreeSpaceEx(%s) -> path not found", lpDirectoryName);
        set_err(ERROR_PATH_NOT_FOUND);
        return FALSE;
    }
    if (statvfs(path, &vs) != 0) {
        set_err(ERROR_PATH_NOT_FOUND);
        return FALSE;
    }
    uint64_t unit = vs.f_frsize ? vs.f_frsize : vs.f_bsize;
    if (lpFreeBytesAvailable)
        *lpFreeBytesAvailable = (uint64_t)vs.f_bavail * unit;
    if (lpTotalNumberOfBytes)
        *lpTotalNumberOfBytes = (uint64_t)vs.f_blocks * unit;
    if (lpTotalNumberOfFreeBytes)
        *lpTotalNumberOfFreeBytes = (uint64_t)vs.f_bfree * unit;
    trace("GetDiskFreeSpaceEx(%s -> %s) total=%llu free=%llu", lpDirectoryName, path,
          (unsigned long long)vs.f_blocks * unit, (unsigned long long)vs.f_bfree * unit);
    set_err(ERROR_SUCCESS);
    return TRUE;
}

/* ------------------------------------------------------------------------------------------ */
/* KernelIoControl: IOCTL_HAL_GET_DEVICEID                                                    */
/* ------------------------------------------------------------------------------------------ */

/*
 * DEVICE_ID (pkfuncs.h), as GetDeviceID in Main.vb reads it:
 *   DWORD dwSize              bytes needed for the whole structure (written even on failure)
 *   DWORD dwPresetIDOffset    } "preset" (hardware) ID bytes: the first 6 bytes of machine-id
 *   DWORD dwPresetIDBytes     }
 *   DWORD dwPlatformIDOffset  } "platform" ID bytes: the other 10 bytes
 *   DWORD dwPlatformIDBytes   }
 *   followed by the ID bytes. The 16 bytes read back as the machine-id, uppercase, 8-4-4-4-12.
 */
#define PRESET_BYTES 6
#define PLATFORM_BYTES 10

static int machine_id(unsigned char id[16])
{
    static const char *files[] = {"/etc/machine-id", "/var/lib/dbus/machine-id"};
    for (size_t f = 0; f < sizeof files / sizeof *files; f++) {
        char text[128];
        if (!read_text(files[f], text, sizeof text))
            continue;
        int ok = 1;
        for (int i = 0; i < 16 && ok; i++) {
            unsigned v;
            if (sscanf(text + 2 * i, "%2x", &v) != 1)
                ok = 0;
            else
                id[i] = (unsigned char)v;
        }
        if (ok)
            return 1;
    }
    return 0;
}

EXPORT BOOL KernelIoControl(DWORD dwIoControlCode, void *lpInBuf, DWORD nInBufSize,
                            unsigned char *lpOutBuf, DWORD nOutBufSize, DWORD *lpBytesReturned)
{
    (void)lpInBuf;
    (void)nInBufSize;
    if (dwIoControlCode != IOCTL_HAL_GET_DEVICEID) {
        trace("KernelIoControl(0x%x) not supported", dwIoControlCode);
        set_err(ERROR_NOT_SUPPORTED);
        return FALSE;
    }
    unsigned char id[16];
    if (!machine_id(id)) {
        set_err(ERROR_NOT_SUPPORTED);
        return FALSE;
    }
    const DWORD header = 5 * sizeof(DWORD);
    const DWORD need = header + PRESET_BYTES + PLATFORM_BYTES;
    if (!lpOutBuf || nOutBufSize < sizeof(DWORD)) {
        set_err(ERROR_INVALID_PARAMETER);
        return FALSE;
    }
    if (nOutBufSize < need) {
        memcpy(lpOutBuf, &need, sizeof need); /* dwSize tells the caller how much to allocate */
        trace("KernelIoControl(IOCTL_HAL_GET_DEVICEID, %u bytes) -> need %u", nOutBufSize, need);
        set_err(ERROR_INSUFFICIENT_BUFFER);
        return FALSE;
    }
    DWORD hdr[5] = {need, header, PRESET_BYTES, header + PRESET_BYTES, PLATFORM_BYTES};
    memcpy(lpOutBuf, hdr, sizeof hdr);
    memcpy(lpOutBuf + header, id, PRESET_BYTES + PLATFORM_BYTES);
    if (lpBytesReturned)
        *lpBytesReturned = need;
    trace("KernelIoControl(IOCTL_HAL_GET_DEVICEID, %u bytes) -> %u bytes", nOutBufSize, need);
    set_err(ERROR_SUCCESS);
    return TRUE;
}

/* ------------------------------------------------------------------------------------------ */
/* Power policy and system parameters                                                         */
/* ------------------------------------------------------------------------------------------ */

/* No power manager to tell (PPN_UNATTENDEDMODE and the like): the notice is taken. */
EXPORT BOOL PowerPolicyNotify(DWORD dwMessage, DWORD dwData)
{
    trace("PowerPolicyNotify(%u, %u)", dwMessage, dwData);
    set_err(ERROR_SUCCESS);
    return TRUE;
}

#define SPI_GETOEMINFO 258

static void trim(char *s)
{
    size_t n = strlen(s);
    while (n && (s[n - 1] == '\n' || s[n - 1] == ' ' || s[n - 1] == '\r' || s[n - 1] == '\0'))
        s[--n] = 0;
}

/*
 * SPI_GETOEMINFO: the machine's maker and model as this OS reports them (DMI sys_vendor and
 * product_name, or the device-tree model); FALSE when it reports none. pvParam is the caller's
 * StringBuilder (Ansi), uiParam its size.
 */
EXPORT BOOL SystemParametersInfo(DWORD uiAction, DWORD uiParam, char *pvParam, DWORD fWinIni)
{
    (void)fWinIni;
    if (uiAction != SPI_GETOEMINFO) {
        set_err(ERROR_NOT_SUPPORTED);
        return FALSE;
    }
    char vendor[128] = "", product[128] = "", info[260] = "";
    read_text("/sys/class/dmi/id/sys_vendor", vendor, sizeof vendor);
    read_text("/sys/class/dmi/id/product_name", product, sizeof product);
    trim(vendor);
    trim(product);
    if (*vendor)
        snprintf(info, sizeof info, "%s%s%s", vendor, *product ? " " : "", product);
    else if (read_text("/proc/device-tree/model", info, sizeof info))
        trim(info);
    trace("SystemParametersInfo(SPI_GETOEMINFO) -> \"%s\"", info);
    if (!*info) {
        set_err(ERROR_NOT_SUPPORTED);
        return FALSE;
    }
    if (!pvParam || uiParam < 2) {
        set_err(ERROR_INSUFFICIENT_BUFFER);
        return FALSE;
    }
    snprintf(pvParam, uiParam, "%s", info);
    set_err(ERROR_SUCCESS);
    return TRUE;
}

/* ------------------------------------------------------------------------------------------ */
/* Registry: empty                                                                            */
/* ------------------------------------------------------------------------------------------ */

static int is_root_key(uint32_t h) { return h >= 0x80000000u && h <= 0x80000003u; }

EXPORT int32_t RegOpenKeyEx(uint32_t hKey, const char *lpSubKey, DWORD ulOptions,
                            DWORD samDesired, uint32_t *phkResult)
{
    (void)ulOptions;
    (void)samDesired;
    if (phkResult)
        *phkResult = 0;
    if (!is_root_key(hKey)) {
        set_err(ERROR_INVALID_HANDLE);
        return ERROR_INVALID_HANDLE;
    }
    if (!lpSubKey || !*lpSubKey) { /* the root key itself exists, empty */
        if (phkResult)
            *phkResult = hKey;
        set_err(ERROR_SUCCESS);
        return ERROR_SUCCESS;
    }
    trace("RegOpenKeyEx(0x%x, %s) -> ERROR_FILE_NOT_FOUND", hKey, lpSubKey);
    set_err(ERROR_FILE_NOT_FOUND);
    return ERROR_FILE_NOT_FOUND;
}

EXPORT int32_t RegQueryValueEx(uint32_t hKey, const char *lpValueName, DWORD *lpReserved,
                               DWORD *lpType, unsigned char *lpData, DWORD *lpcbData)
{
    (void)lpValueName;
    (void)lpReserved;
    (void)lpType;
    (void)lpData;
    (void)lpcbData;
    int32_t rc = is_root_key(hKey) ? ERROR_FILE_NOT_FOUND : ERROR_INVALID_HANDLE;
    set_err((DWORD)rc);
    return rc;
}

EXPORT int32_t RegCloseKey(uint32_t hKey)
{
    int32_t rc = is_root_key(hKey) ? ERROR_SUCCESS : ERROR_INVALID_HANDLE;
    set_err((DWORD)rc);
    return rc;
}

/* ------------------------------------------------------------------------------------------ */
/* Windows and shell: no other windows                                                        */
/* ------------------------------------------------------------------------------------------ */

EXPORT int32_t FindWindow(const uint16_t *lpClassName, const uint16_t *lpWindowName)
{
    (void)lpClassName;
    (void)lpWindowName;
    trace("FindWindow -> 0");
    set_err(ERROR_SUCCESS);
    return 0;
}

EXPORT BOOL SetForegroundWindow(intptr_t hWnd)
{
    (void)hWnd;
    set_err(ERROR_SUCCESS);
    return TRUE;
}

/* Window longs set through SetWindowLong, kept so GetWindowLong reads them back. */
typedef struct wlong {
    intptr_t hwnd;
    int32_t index;
    int32_t value;
    struct wlong *next;
} wlong_t;
static wlong_t *g_wlongs;

static wlong_t *find_wlong(intptr_t hwnd, int32_t index)
{
    for (wlong_t *w = g_wlongs; w; w = w->next)
        if (w->hwnd == hwnd && w->index == index)
            return w;
    return NULL;
}

EXPORT int32_t GetWindowLong(intptr_t hWnd, int32_t nIndex)
{
    pthread_mutex_lock(&g_lock);
    wlong_t *w = find_wlong(hWnd, nIndex);
    int32_t v = w ? w->value : 0;
    pthread_mutex_unlock(&g_lock);
    set_err(ERROR_SUCCESS);
    return v;
}

EXPORT int32_t SetWindowLong(intptr_t hWnd, int32_t nIndex, int32_t dwNewLong)
{
    pthread_mutex_lock(&g_lock);
    wlong_t *w = find_wlong(hWnd, nIndex);
    int32_t old = w ? w->value : 0;
    if (!w && (w = calloc(1, sizeof *w))) {
        w->hwnd = hWnd;
        w->index = nIndex;
        w->next = g_wlongs;
        g_wlongs = w;
    }
    if (w)
        w->value = dwNewLong;
    pthread_mutex_unlock(&g_lock);
    set_err(ERROR_SUCCESS);
    return old;
}

/* aygshell.dll */
typedef struct {
    DWORD cbSize;
    intptr_t hwndClient;
    int32_t ptDownx, ptDowny;
    DWORD dwFlags;
} SHRGINFO;

EXPORT DWORD SHRecognizeGesture(SHRGINFO *shrg)
{
    (void)shrg;
    set_err(ERROR_SUCCESS);
    return 0; /* no tap-and-hold: mouse right-click opens context menus on this host */
}
