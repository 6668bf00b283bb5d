/* Stand-in for the handheld's coredll (message queues, events, waits and power notifications that
 * PowerTracker declares): named point-to-point message queues, manual/auto-reset events,
 * WaitForSingleObject on both, and a power watcher that reports "device woke up" when a tester
 * touches the file $COREDLL_POWER_FILE (default /tmp/coredll-power-on).
 *
 * Build: gcc -shared -fPIC -O2 -o libcoredll.so coredll.c -lpthread
 * Mono loads it for "coredll" when libcoredll.so lies beside the program's .exe.
 */

#include <errno.h>
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <unistd.h>

typedef int32_t BOOL;
typedef uint32_t DWORD;
typedef void *HANDLE;

#define TRUE 1
#define FALSE 0
#define INFINITE 0xFFFFFFFFu
#define WAIT_OBJECT_0 0x00000000u
#define WAIT_TIMEOUT 0x00000102u
#define WAIT_FAILED 0xFFFFFFFFu

#define EVENT_RESET 2
#define EVENT_SET 3

#define PBT_TRANSITION 0x00000001u
#define POWER_STATE_ON 0x00010000u
#define POWER_NOTIFY_ALL 0xFFFFFFFFu

#define DEFAULT_POWER_FILE "/tmp/coredll-power-on"
#define POWER_POLL_MS 100
#define MAX_HANDLES 1024

/* What the program passes to CreateMsgQueue: five 32-bit fields. */
typedef struct {
    DWORD dwSize;
    DWORD dwFlags;
    DWORD dwMaxMessages;
    DWORD cbMaxMessage;
    BOOL bReadAccess;
} MSGQUEUEOPTIONS;

/* ---------------------------------------------------------------- objects */

typedef struct message {
    struct message *next;
    DWORD length;
    unsigned char data[];
} message;

/* A queue; each handle (read or write side) and each power watcher holds one reference. */
typedef struct queue {
    struct queue *next_named;
    char *name;
    int references;
    DWORD max_messages; /* 0: no limit */
    DWORD max_message_size;
    DWORD count;
    message *head, *tail;
} queue;

typedef struct {
    int manual_reset;
    int signalled;
} event;

typedef struct {
    queue *target;
    DWORD flags;
    char *path;
    int stop;
    pthread_t thread;
} power_watch;

enum kind { FREE_SLOT = 0, QUEUE_READ, QUEUE_WRITE, EVENT, POWER_WATCH };

typedef struct {
    enum kind kind;
    void *object;
} slot;

/* One lock guards every object; one condition is broadcast whenever any object changes. */
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t changed;
static pthread_once_t once = PTHREAD_ONCE_INIT;
static slot handles[MAX_HANDLES];
static queue *named_queues;

static void init_condition(void)
{
    pthread_condattr_t attributes;
    pthread_condattr_init(&attributes);
    pthread_condattr_setclock(&attributes, CLOCK_MONOTONIC);
    pthread_cond_init(&changed, &attributes);
    pthread_condattr_destroy(&attributes);
}

/* Handles are slot numbers + 1, so none is zero. Called with the lock held. */
static HANDLE new_handle(enum kind kind, void *object)
{
    for (int i = 0; i < MAX_HANDLES; i++) {
        if (handles[i].kind == FREE_SLOT) {
            handles[i].kind = kind;
            handles[i].object = object;
            return (HANDLE)(intptr_t)(i + 1);
        }
    }
    return NULL;
}

static slot *find_handle(HANDLE h)
{
    intptr_t index = (intptr_t)h - 1;
    if (index < 0 || index >= MAX_HANDLES || handles[index].kind == FREE_SLOT)
        return NULL;
    return &handles[index];
}

/* ---------------------------------------------------------------- queues (lock held) */

static void release_queue(queue *q)
{
    if (--q->references > 0)
        return;
    if (q->name) {
        for (queue **link = &named_queues; *link; link = &(*link)->next_named) {
            if (*link == q) {
                *link = q->next_named;
                break;
            }
        }
    }
    while (q->head) {
        message *m = q->head;
        q->head = m->next;
        free(m);
    }
    free(q->name);
    free(q);
}

static int post_message(queue *q, const void *data, DWORD length)
{
    if (length > q->max_message_size)
        return FALSE;
    if (q->max_messages != 0 && q->count >= q->max_messages)
        return FALSE;
    message *m = malloc(sizeof(message) + length);
    if (!m)
        return FALSE;
    m->next = NULL;
    m->length = length;
    memcpy(m->data, data, length);
    if (q->tail)
        q->tail->next = m;
    else
        q->head = m;
    q->tail = m;
    q->count++;
    pthread_cond_broadcast(&changed);
    return TRUE;
}

/* Is the object behind a slot signalled? Consumes an auto-reset event's signal. */
static int take_signal(slot *s)
{
    switch (s->kind) {
    case QUEUE_READ:
        return ((queue *)s->object)->count > 0;
    case QUEUE_WRITE: {
        queue *q = s->object;
        return q->max_messages == 0 || q->count < q->max_messages;
    }
    case EVENT: {
        event *e = s->object;
        if (!e->signalled)
            return 0;
        if (!e->manual_reset)
            e->signalled = 0;
        return 1;
    }
    default:
        return 0;
    }
}

static void deadline_after(DWORD milliseconds, struct timespec *deadline)
{
    clock_gettime(CLOCK_MONOTONIC, deadline);
    deadline->tv_sec += milliseconds / 1000;
    deadline->tv_nsec += (long)(milliseconds % 1000) * 1000000L;
    if (deadline->tv_nsec >= 1000000000L) {
        deadline->tv_sec++;
        deadline->tv_nsec -= 1000000000L;
    }
}

/* Waits until the handle is signalled; returns the wait result. Called with the lock held. */
static DWORD wait_handle(HANDLE h, DWORD milliseconds)
{
    struct timespec deadline;
    if (milliseconds != INFINITE)
        deadline_after(milliseconds, &deadline);
    for (;;) {
        slot *s = find_handle(h);
        if (!s || s->kind == POWER_WATCH)
            return WAIT_FAILED;
        if (take_signal(s))
            return WAIT_OBJECT_0;
        if (milliseconds == 0)
            return WAIT_TIMEOUT;
        int result = milliseconds == INFINITE
                         ? pthread_cond_wait(&changed, &lock)
                         : pthread_cond_timedwait(&changed, &lock, &deadline);
        if (result == ETIMEDOUT) {
            s = find_handle(h);
            return s && take_signal(s) ? WAIT_OBJECT_0 : WAIT_TIMEOUT;
        }
    }
}

/* ---------------------------------------------------------------- message queues */

HANDLE CreateMsgQueue(const char *name, const MSGQUEUEOPTIONS *options)
{
    if (!options || options->dwSize < sizeof(MSGQUEUEOPTIONS) || options->cbMaxMessage == 0)
        return NULL;
    pthread_once(&once, init_condition);
    pthread_mutex_lock(&lock);

    queue *q = NULL;
    if (name && *name) {
        for (q = named_queues; q; q = q->next_named)
            if (strcmp(q->name, name) == 0)
                break;
    }
    if (!q) {
        q = calloc(1, sizeof(queue));
        if (!q)
            goto failed;
        q->max_messages = options->dwMaxMessages;
        q->max_message_size = options->cbMaxMessage;
        if (name && *name) {
            q->name = strdup(name);
            q->next_named = named_queues;
            named_queues = q;
        }
    }
    q->references++;
    HANDLE h = new_handle(options->bReadAccess ? QUEUE_READ : QUEUE_WRITE, q);
    if (!h)
        release_queue(q);
    pthread_mutex_unlock(&lock);
    return h;

failed:
    pthread_mutex_unlock(&lock);
    return NULL;
}

BOOL ReadMsgQueue(HANDLE hMsgQ, void *lpBuffer, DWORD cbBufferSize, DWORD *lpNumberOfBytesRead,
                  DWORD dwTimeout, DWORD *pdwFlags)
{
    pthread_once(&once, init_condition);
    pthread_mutex_lock(&lock);
    BOOL result = FALSE;
    slot *s = find_handle(hMsgQ);
    if (!s || s->kind != QUEUE_READ || !lpBuffer)
        goto done;
    if (wait_handle(hMsgQ, dwTimeout) != WAIT_OBJECT_0)
        goto done;

    queue *q = find_handle(hMsgQ)->object;
    message *m = q->head;
    if (m->length > cbBufferSize)
        goto done; /* the message stays queued */
    q->head = m->next;
    if (!q->head)
        q->tail = NULL;
    q->count--;
    memcpy(lpBuffer, m->data, m->length);
    if (lpNumberOfBytesRead)
        *lpNumberOfBytesRead = m->length;
    if (pdwFlags)
        *pdwFlags = 0;
    free(m);
    pthread_cond_broadcast(&changed);
    result = TRUE;

done:
    pthread_mutex_unlock(&lock);
    return result;
}

/* ---------------------------------------------------------------- events */

HANDLE CreateEvent(int32_t dwReserved1, BOOL bManualReset, BOOL bInitialState, const char *name)
{
    (void)dwReserved1;
    (void)name; /* events are not shared by name here */
    event *e = calloc(1, sizeof(event));
    if (!e)
        return NULL;
    e->manual_reset = bManualReset != 0;
    e->signalled = bInitialState != 0;
    pthread_once(&once, init_condition);
    pthread_mutex_lock(&lock);
    HANDLE h = new_handle(EVENT, e);
    pthread_mutex_unlock(&lock);
    if (!h)
        free(e);
    return h;
}

/* EVENT_SET or EVENT_RESET; other functions (EVENT_PULSE) are not offered and answer FALSE. */
BOOL EventModify(HANDLE hEvent, DWORD func)
{
    pthread_once(&once, init_condition);
    pthread_mutex_lock(&lock);
    BOOL result = FALSE;
    slot *s = find_handle(hEvent);
    if (s && s->kind == EVENT) {
        event *e = s->object;
        result = TRUE;
        switch (func) {
        case EVENT_SET:
            e->signalled = 1;
            break;
        case EVENT_RESET:
            e->signalled = 0;
            break;
        default:
            result = FALSE;
        }
        pthread_cond_broadcast(&changed);
    }
    pthread_mutex_unlock(&lock);
    return result;
}

DWORD WaitForSingleObject(HANDLE hHandle, DWORD dwMilliseconds)
{
    pthread_once(&once, init_condition);
    pthread_mutex_lock(&lock);
    DWORD result = wait_handle(hHandle, dwMilliseconds);
    pthread_mutex_unlock(&lock);
    return result;
}

/* ---------------------------------------------------------------- power notifications */

static void *watch_power(void *argument)
{
    power_watch *w = argument;
    for (;;) {
        pthread_mutex_lock(&lock);
        int stop = w->stop;
        pthread_mutex_unlock(&lock);
        if (stop)
            break;

        /* The device "woke up" when the tester's file exists; removing it consumes the report. */
        if (unlink(w->path) == 0) {
            DWORD broadcast[3] = {PBT_TRANSITION, POWER_STATE_ON, 0};
            pthread_mutex_lock(&lock);
            if (w->flags & PBT_TRANSITION)
                post_message(w->target, broadcast, sizeof broadcast);
            pthread_mutex_unlock(&lock);
        }

        struct timespec pause = {0, POWER_POLL_MS * 1000000L};
        nanosleep(&pause, NULL);
    }
    return NULL;
}

HANDLE RequestPowerNotifications(HANDLE hMsgQ, DWORD Flags)
{
    pthread_once(&once, init_condition);
    const char *path = getenv("COREDLL_POWER_FILE");
    if (!path || !*path)
        path = DEFAULT_POWER_FILE;

    power_watch *w = calloc(1, sizeof(power_watch));
    if (!w)
        return NULL;
    w->flags = Flags;
    w->path = strdup(path);

    pthread_mutex_lock(&lock);
    slot *s = find_handle(hMsgQ);
    HANDLE h = NULL;
    if (s && (s->kind == QUEUE_READ || s->kind == QUEUE_WRITE) && w->path) {
        w->target = s->object;
        w->target->references++;
        h = new_handle(POWER_WATCH, w);
        if (h && pthread_create(&w->thread, NULL, watch_power, w) != 0) {
            handles[(intptr_t)h - 1].kind = FREE_SLOT;
            h = NULL;
        }
        if (!h)
            release_queue(w->target);
    }
    pthread_mutex_unlock(&lock);

    if (!h) {
        free(w->path);
        free(w);
    }
    return h;
}

BOOL StopPowerNotifications(HANDLE h)
{
    pthread_once(&once, init_condition);
    pthread_mutex_lock(&lock);
    slot *s = find_handle(h);
    if (!s || s->kind != POWER_WATCH) {
        pthread_mutex_unlock(&lock);
        return FALSE;
    }
    power_watch *w = s->object;
    s->kind = FREE_SLOT;
    s->object = NULL;
    w->stop = 1;
    pthread_mutex_unlock(&lock);

    pthread_join(w->thread, NULL);

    pthread_mutex_lock(&lock);
    release_queue(w->target);
    pthread_mutex_unlock(&lock);
    free(w->path);
    free(w);
    return TRUE;
}

/* ---------------------------------------------------------------- handles */

BOOL CloseHandle(HANDLE h)
{
    pthread_once(&once, init_condition);
    pthread_mutex_lock(&lock);
    slot *s = find_handle(h);
    if (!s || s->kind == POWER_WATCH) {
        pthread_mutex_unlock(&lock);
        return FALSE;
    }
    if (s->kind == EVENT)
        free(s->object);
    else
        release_queue(s->object);
    s->kind = FREE_SLOT;
    s->object = NULL;
    pthread_cond_broadcast(&changed);
    pthread_mutex_unlock(&lock);
    return TRUE;
}
