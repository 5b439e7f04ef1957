/*
 * Stand-in for Windows' kernel32 on Linux: built with cc into libkernel32.so, it holds only
 * the members that MemMap and MemChannel declare and call. Named maps are POSIX shared memory
 * objects, named events are POSIX named semaphores, so that several processes really share a
 * map and wake each other. Handles and view addresses are 32-bit ints, as the callers keep
 * them, so views are placed below 2 GB.
 */
#include <errno.h>
#include <fcntl.h>
#include <pthread.h>
#include <sched.h>
#include <semaphore.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <sys/file.h>
#include <sys/mman.h>
#include <sys/stat.h>
#include <time.h>
#include <unistd.h>

#define ERROR_ALREADY_EXISTS 183
#define ERROR_NOT_ENOUGH_MEMORY 8
#define WAIT_OBJECT_0 0
#define WAIT_TIMEOUT 0x102
#define WAIT_FAILED -1
#define MAX_OBJECTS 1024
#define VIEW_HINT_START 0x10000000UL
#define VIEW_HINT_STEP 0x01000000UL
#define VIEW_LIMIT 0x80000000UL

/* A handle is an index into this table plus one; a map keeps its fd, an event its semaphore. */
static struct object {
    int used;
    int fd;
    sem_t *sem;
    char name[256];
} objects[MAX_OBJECTS];

static struct view {
    uintptr_t address;
    size_t length;
} views[MAX_OBJECTS];

static pthread_mutex_t table_lock = PTHREAD_MUTEX_INITIALIZER;
static __thread int last_error;

/* POSIX names start with one '/' and hold no other, so "Global/X" becomes "/gmailworker.Global_X". */
static void posix_name(const char *name, char *out, size_t size) {
    snprintf(out, size, "/gmailworker.%s", name);
    for (char *c = out + 1; *c; c++)
        if (*c == '/') *c = '_';
}

static int new_handle(int fd, sem_t *sem, const char *name) {
    pthread_mutex_lock(&table_lock);
    for (int i = 0; i < MAX_OBJECTS; i++) {
        if (!objects[i].used) {
            objects[i].used = 1;
            objects[i].fd = fd;
            objects[i].sem = sem;
            snprintf(objects[i].name, sizeof objects[i].name, "%s", name);
            pthread_mutex_unlock(&table_lock);
            return i + 1;
        }
    }
    pthread_mutex_unlock(&table_lock);
    return 0;
}

static struct object *find(int handle) {
    if (handle < 1 || handle > MAX_OBJECTS || !objects[handle - 1].used) return NULL;
    return &objects[handle - 1];
}

/* Creating, opening and removing maps are serialised across processes by a lock file whose
 * flock is dropped when its holder dies. */
static int lock_names(void) {
    int fd = open("/dev/shm/gmailworker.lock", O_RDWR | O_CREAT, 0600);
    if (fd >= 0) flock(fd, LOCK_EX);
    return fd;
}

static void unlock_names(int fd) {
    if (fd >= 0) close(fd);
}

/* Every open map holds a shared flock on its own descriptor; whoever can take it exclusively
 * holds the last handle, so the map is gone when that handle closes or its process dies. */
static int last_holder(int fd) {
    return flock(fd, LOCK_EX | LOCK_NB) == 0;
}

int CreateFileMappingA(int hFile, void *attributes, int protect, int sizeHigh, int sizeLow, const char *name) {
    char shm_name[300];
    posix_name(name, shm_name, sizeof shm_name);
    int names = lock_names();
    int fd = shm_open(shm_name, O_RDWR, 0600);
    if (fd >= 0 && last_holder(fd)) {
        close(fd);
        shm_unlink(shm_name);
        fd = -1;
    }
    last_error = fd >= 0 ? ERROR_ALREADY_EXISTS : 0;
    if (fd < 0) {
        fd = shm_open(shm_name, O_RDWR | O_CREAT | O_EXCL, 0600);
        if (fd < 0 || ftruncate(fd, ((off_t)(unsigned)sizeHigh << 32) | (unsigned)sizeLow) != 0) {
            last_error = errno;
            if (fd >= 0) close(fd);
            unlock_names(names);
            return 0;
        }
    }
    flock(fd, LOCK_SH);
    unlock_names(names);
    int handle = new_handle(fd, NULL, shm_name);
    if (handle == 0) {
        close(fd);
        last_error = ERROR_NOT_ENOUGH_MEMORY;
    }
    return handle;
}

int MapViewOfFile(int hFileMappingObject, int desiredAccess, int offsetHigh, int offsetLow, int bytesToMap) {
    struct object *map = find(hFileMappingObject);
    struct stat st;
    if (map == NULL || map->fd < 0 || fstat(map->fd, &st) != 0) {
        last_error = EBADF;
        return 0;
    }
    off_t offset = ((off_t)(unsigned)offsetHigh << 32) | (unsigned)offsetLow;
    size_t length = bytesToMap ? (size_t)(unsigned)bytesToMap : (size_t)(st.st_size - offset);
    if (offset + (off_t)length > st.st_size) {
        last_error = ERROR_NOT_ENOUGH_MEMORY;
        return 0;
    }
    for (uintptr_t hint = VIEW_HINT_START; hint + length < VIEW_LIMIT; hint += VIEW_HINT_STEP) {
        void *address = mmap((void *)hint, length, PROT_READ | PROT_WRITE, MAP_SHARED, map->fd, offset);
        if (address == MAP_FAILED) break;
        if ((uintptr_t)address + length <= VIEW_LIMIT) {
            pthread_mutex_lock(&table_lock);
            for (int i = 0; i < MAX_OBJECTS; i++) {
                if (views[i].address == 0) {
                    views[i].address = (uintptr_t)address;
                    views[i].length = length;
                    break;
                }
            }
            pthread_mutex_unlock(&table_lock);
            return (int)(uintptr_t)address;
        }
        munmap(address, length);
    }
    last_error = ERROR_NOT_ENOUGH_MEMORY;
    return 0;
}

int UnmapViewOfFile(int address) {
    int done = 0;
    pthread_mutex_lock(&table_lock);
    for (int i = 0; i < MAX_OBJECTS && !done; i++) {
        if (views[i].address == (uintptr_t)(unsigned)address) {
            done = munmap((void *)views[i].address, views[i].length) == 0;
            views[i].address = 0;
        }
    }
    pthread_mutex_unlock(&table_lock);
    return done;
}

int CloseHandle(int hObject) {
    struct object *object = find(hObject);
    if (object == NULL) return 0;
    if (object->sem != NULL) {
        sem_close(object->sem);
    } else {
        int names = lock_names();
        if (last_holder(object->fd)) shm_unlink(object->name);
        close(object->fd);
        unlock_names(names);
    }
    pthread_mutex_lock(&table_lock);
    object->used = 0;
    pthread_mutex_unlock(&table_lock);
    return 1;
}

int GetLastError(void) {
    return last_error;
}

int InterlockedCompareExchange(int target, int value, int comperand) {
    return __sync_val_compare_and_swap((volatile int *)(uintptr_t)(unsigned)target, comperand, value);
}

void Sleep(unsigned milliseconds) {
    if (milliseconds == 0) {
        sched_yield();
        return;
    }
    struct timespec pause = {milliseconds / 1000, (milliseconds % 1000) * 1000000};
    nanosleep(&pause, NULL);
}

/* An auto-reset event: the semaphore counts no further than 1, and a wait takes the signal. */
int CreateEventA(void *attributes, int manualReset, int initialState, const char *name) {
    char sem_name[300];
    posix_name(name, sem_name, sizeof sem_name);
    sem_t *sem = sem_open(sem_name, O_CREAT | O_EXCL, 0600, initialState ? 1 : 0);
    last_error = 0;
    if (sem == SEM_FAILED && errno == EEXIST) {
        sem = sem_open(sem_name, 0);
        last_error = ERROR_ALREADY_EXISTS;
    }
    if (sem == SEM_FAILED) {
        last_error = errno;
        return 0;
    }
    int handle = new_handle(-1, sem, sem_name);
    if (handle == 0) {
        sem_close(sem);
        last_error = ERROR_NOT_ENOUGH_MEMORY;
    }
    return handle;
}

int SetEvent(int hEvent) {
    struct object *event = find(hEvent);
    int value;
    if (event == NULL || event->sem == NULL) return 0;
    if (sem_getvalue(event->sem, &value) == 0 && value > 0) return 1;
    return sem_post(event->sem) == 0;
}

int WaitForSingleObject(int hHandle, int milliseconds) {
    struct object *event = find(hHandle);
    struct timespec deadline;
    if (event == NULL || event->sem == NULL) return WAIT_FAILED;
    clock_gettime(CLOCK_REALTIME, &deadline);
    deadline.tv_sec += milliseconds / 1000;
    deadline.tv_nsec += (long)(milliseconds % 1000) * 1000000;
    if (deadline.tv_nsec >= 1000000000) {
        deadline.tv_sec++;
        deadline.tv_nsec -= 1000000000;
    }
    while (sem_timedwait(event->sem, &deadline) != 0) {
        if (errno == ETIMEDOUT) return WAIT_TIMEOUT;
        if (errno != EINTR) return WAIT_FAILED;
    }
    return WAIT_OBJECT_0;
}
