/*
 * Stand-in for coredll.dll, the Windows CE system library, built as libcoredll.so for Mono.
 * Only the calls a job of the program reaches: FindWindow (AudioEngine) and the power,
 * idle-timer and message-queue calls of DeviceSleepManager. Mono, asked for "coredll.dll", loads
 * libcoredll.so from the folder of the calling assembly (no dllmap needed). The Declare lines'
 * Strings are Ansi: UTF-8 char*. CreateMsgQueue's and SetPowerRequirement's names come ByVal, as
 * Mono can't marshal a VB ByRef String there; the names are not read.
 *
 * Build (the program's project runs this into the exe's folder):
 *   gcc -shared -fPIC -O2 -Wall -o <exe folder>/libcoredll.so coredll.c -lpthread
 *
 * FindWindow finds a "window" that stubs/WindowsMobile's MessageWindow registered: a file
 *   <dir>/<class>@<title>.window   holding "<port> <pid>"
 * where <dir> is $TMPDIR (else $TMP, $TEMP, /tmp) + "/dalralin-windows-<uid>", and every byte of
 * class and title other than A-Z a-z 0-9 is written %XX (upper-case hex). The handle returned is
 * the port of the window's loopback link, 0 when there is no such file or its process is gone.
 *
 * Nothing here changes the power state, so no power notification is ever queued: the message
 * queue is a handle that WaitForSingleObject and ReadMsgQueue wait on until their timeout
 * lapses (WAIT_TIMEOUT, nothing read) or it is closed (WAIT_FAILED), as on a device whose
 * screen stays on. Handles that were not made here, or are closed, fail at once.
 */
#include <errno.h>
#include <pthread.h>
#include <signal.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <unistd.h>

#define WAIT_TIMEOUT 0x00000102u
#define WAIT_FAILED 0xFFFFFFFFu
#define INFINITE_WAIT (-1)

/* ---- FindWindow ---------------------------------------------------------------------- */

static void append_escaped(char *out, size_t size, const char *s)
{
    static const char hex[] = "0123456789ABCDEF";
    size_t n = strlen(out);
    for (; s && *s && n + 4 < size; s++) {
        unsigned char c = (unsigned char)*s;
        if ((c >= 'A' && c <= 'Z') || (c >= 'a' && c <= 'z') || (c >= '0' && c <= '9')) {
            out[n++] = (char)c;
        } else {
            out[n++] = '%';
            out[n++] = hex[c >> 4];
            out[n++] = hex[c & 15];
        }
    }
    out[n] = 0;
}

intptr_t FindWindow(const char *lpClassName, const char *lpWindowName)
{
    const char *tmp = getenv("TMPDIR");
    if (!tmp || !*tmp) tmp = getenv("TMP");
    if (!tmp || !*tmp) tmp = getenv("TEMP");
    if (!tmp || !*tmp) tmp = "/tmp";

    char path[4096];
    snprintf(path, sizeof path, "%s/dalralin-windows-%u/", tmp, (unsigned)getuid());
    append_escaped(path, sizeof path, lpClassName);
    strncat(path, "@", sizeof path - strlen(path) - 1);
    append_escaped(path, sizeof path, lpWindowName);
    strncat(path, ".window", sizeof path - strlen(path) - 1);

    FILE *f = fopen(path, "r");
    if (!f) return 0;
    int port = 0, pid = 0;
    int got = fscanf(f, "%d %d", &port, &pid);
    fclose(f);
    if (got != 2 || port <= 0 || pid <= 0) return 0;
    /* A file left by an engine that died is no window. */
    if (kill((pid_t)pid, 0) != 0 && errno != EPERM) return 0;
    return (intptr_t)port;
}

/* ---- Message queues ------------------------------------------------------------------ */

typedef struct {
    uint32_t dwSize;
    uint32_t dwFlags;
    uint32_t dwMaxMessages;
    uint32_t cbMaxMessage;
    int32_t bReadAccess;
} MSGQUEUEOPTIONS;

/* No call here writes to a queue, so a queue holds no messages: it is a handle to wait on
   until the timeout lapses or the queue is closed. */
typedef struct msgqueue {
    struct msgqueue *next;
    pthread_cond_t cond;
    int closed, waiters;
} msgqueue;

typedef struct notifier {
    struct notifier *next;
    msgqueue *queue;
} notifier;

typedef struct powerreq {
    struct powerreq *next;
} powerreq;

static pthread_mutex_t g_lock = PTHREAD_MUTEX_INITIALIZER;
static msgqueue *g_queues = NULL;
static notifier *g_notifiers = NULL;
static powerreq *g_requirements = NULL;

/* Called with g_lock held. */
static msgqueue *find_queue(void *h)
{
    for (msgqueue *q = g_queues; q; q = q->next)
        if ((void *)q == h) return q;
    return NULL;
}

/* Waits, with g_lock held, until q is closed or the timeout (ms, -1 for ever) lapses.
   Returns 1 when it timed out, 0 when the queue was closed; frees a closed queue when this
   was its last waiter. */
static int wait_queue(msgqueue *q, int32_t timeout)
{
    struct timespec until;
    clock_gettime(CLOCK_REALTIME, &until);
    if (timeout > 0) {
        until.tv_sec += timeout / 1000;
        until.tv_nsec += (long)(timeout % 1000) * 1000000L;
        if (until.tv_nsec >= 1000000000L) {
            until.tv_sec++;
            until.tv_nsec -= 1000000000L;
        }
    }
    q->waiters++;
    while (!q->closed && timeout != 0) {
        int rc = timeout == INFINITE_WAIT ? pthread_cond_wait(&q->cond, &g_lock)
                                          : pthread_cond_timedwait(&q->cond, &g_lock, &until);
        if (rc == ETIMEDOUT) break;
    }
    q->waiters--;
    int closed = q->closed;
    if (closed && q->waiters == 0) {
        pthread_cond_destroy(&q->cond);
        free(q);
    }
    return !closed;
}

void *CreateMsgQueue(const char *name, MSGQUEUEOPTIONS *options)
{
    (void)name; /* each queue the program makes has its own name; none is opened twice */
    if (!options) return NULL;
    msgqueue *q = calloc(1, sizeof *q);
    if (!q) return NULL;
    pthread_cond_init(&q->cond, NULL);
    pthread_mutex_lock(&g_lock);
    q->next = g_queues;
    g_queues = q;
    pthread_mutex_unlock(&g_lock);
    return q;
}

int32_t CloseMsgQueue(void *h)
{
    pthread_mutex_lock(&g_lock);
    msgqueue *q = NULL;
    for (msgqueue **p = &g_queues; *p; p = &(*p)->next)
        if ((void *)*p == h) {
            q = *p;
            *p = q->next;
            break;
        }
    if (q) {
        q->closed = 1;
        /* A thread still waiting on it wakes, fails its wait and frees it. */
        if (q->waiters > 0) {
            pthread_cond_broadcast(&q->cond);
        } else {
            pthread_cond_destroy(&q->cond);
            free(q);
        }
    }
    pthread_mutex_unlock(&g_lock);
    return q != NULL;
}

uint32_t WaitForSingleObject(void *h, int32_t wait)
{
    pthread_mutex_lock(&g_lock);
    msgqueue *q = find_queue(h);
    uint32_t rc = (q && wait_queue(q, wait)) ? WAIT_TIMEOUT : WAIT_FAILED;
    pthread_mutex_unlock(&g_lock);
    return rc;
}

int32_t ReadMsgQueue(void *h, unsigned char *buffer, uint32_t size, uint32_t *numRead,
                     int32_t timeout, uint32_t *flags)
{
    (void)buffer;
    (void)size;
    (void)flags;
    pthread_mutex_lock(&g_lock);
    msgqueue *q = find_queue(h);
    if (q) wait_queue(q, timeout);
    pthread_mutex_unlock(&g_lock);
    if (numRead) *numRead = 0;
    return 0; /* nothing was read: timed out, or the queue is closed */
}

/* ---- Power manager ------------------------------------------------------------------- */

/* There is no power policy, screen power or idle timer here to change. */
int32_t PowerPolicyNotify(int32_t dwMessage, int32_t dwData)
{
    (void)dwMessage;
    (void)dwData;
    return 1;
}

void SystemIdleTimerReset(void)
{
}

void *RequestPowerNotifications(void *hMsgQueue, uint32_t flags)
{
    (void)flags;
    pthread_mutex_lock(&g_lock);
    notifier *n = NULL;
    msgqueue *q = find_queue(hMsgQueue);
    if (q && (n = calloc(1, sizeof *n))) {
        n->queue = q;
        n->next = g_notifiers;
        g_notifiers = n;
    }
    pthread_mutex_unlock(&g_lock);
    return n;
}

int32_t StopPowerNotifications(void *h)
{
    int32_t found = 0;
    pthread_mutex_lock(&g_lock);
    for (notifier **p = &g_notifiers; *p; p = &(*p)->next)
        if ((void *)*p == h) {
            notifier *n = *p;
            *p = n->next;
            free(n);
            found = 1;
            break;
        }
    pthread_mutex_unlock(&g_lock);
    return found;
}

void *SetPowerRequirement(const char *pvDevice, int32_t deviceState, uint32_t deviceFlags,
                          void *pvSystemState, uint64_t reserved)
{
    (void)pvDevice;
    (void)deviceState;
    (void)deviceFlags;
    (void)pvSystemState;
    (void)reserved;
    powerreq *r = calloc(1, sizeof *r);
    if (!r) return NULL;
    pthread_mutex_lock(&g_lock);
    r->next = g_requirements;
    g_requirements = r;
    pthread_mutex_unlock(&g_lock);
    return r;
}

uint32_t ReleasePowerRequirement(void *hPowerReq)
{
    uint32_t rc = 87; /* ERROR_INVALID_PARAMETER */
    pthread_mutex_lock(&g_lock);
    for (powerreq **p = &g_requirements; *p; p = &(*p)->next)
        if ((void *)*p == hPowerReq) {
            powerreq *r = *p;
            *p = r->next;
            free(r);
            rc = 0; /* ERROR_SUCCESS */
            break;
        }
    pthread_mutex_unlock(&g_lock);
    return rc;
}
