/* Stand-in for kernel32.dll under Mono on Linux (libkernel32.so): the GTA:SA:MP stand-in's process
 * (memory through /proc/<pid>/mem; allocation and remote threads handed to the game over
 * $WINSTUB_DIR/game.sock), kernel32's LoadLibraryW address in the game, and LoadLibraryW /
 * GetProcAddress / FreeLibrary of MelravelIngame.dll, which give a plain stand-in menu window.
 * The INI functions are in ini.c. Only what the binder calls. */
#include "winapi.h"

#include <dlfcn.h>
#include <errno.h>
#include <fcntl.h>
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <time.h>
#include <unistd.h>

/* ---- handles (multiples of 4, like Windows) -------------------------------------------------- */

enum { H_PROCESS = 1, H_THREAD };

struct thread {
    pthread_cond_t done_cond;
    int fd, done, refs;
    DWORD exit_code;
};

struct handle {
    int kind;
    int fd;               /* H_PROCESS: /proc/<pid>/mem */
    struct thread *thread; /* H_THREAD */
};

#define MAX_HANDLES 1024
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static struct handle handles[MAX_HANDLES];

static HANDLE new_handle(int kind, int fd, struct thread *t)
{
    pthread_mutex_lock(&lock);
    for (int i = 0; i < MAX_HANDLES; i++) {
        if (handles[i].kind) continue;
        handles[i] = (struct handle){ kind, fd, t };
        pthread_mutex_unlock(&lock);
        return (HANDLE)(intptr_t)((i + 1) * 4);
    }
    pthread_mutex_unlock(&lock);
    errno = EMFILE;
    return NULL;
}

/* Caller holds lock. */
static struct handle *get_handle(HANDLE h, int kind)
{
    intptr_t v = (intptr_t)h;
    if (v <= 0 || v % 4 || v / 4 > MAX_HANDLES || handles[v / 4 - 1].kind != kind || !kind) return NULL;
    return &handles[v / 4 - 1];
}

static int process_fd(HANDLE process)
{
    pthread_mutex_lock(&lock);
    struct handle *h = get_handle(process, H_PROCESS);
    int fd = h ? h->fd : -1;
    pthread_mutex_unlock(&lock);
    if (fd < 0) errno = EBADF;
    return fd;
}

/* Caller holds lock. */
static void release_thread(struct thread *t)
{
    if (--t->refs) return;
    pthread_cond_destroy(&t->done_cond);
    free(t);
}

EXPORT BOOL CloseHandle(HANDLE handle)
{
    pthread_mutex_lock(&lock);
    struct handle *h = get_handle(handle, H_PROCESS);
    if (!h) h = get_handle(handle, H_THREAD);
    if (!h) { pthread_mutex_unlock(&lock); errno = EBADF; return 0; }
    if (h->kind == H_PROCESS) close(h->fd);
    else release_thread(h->thread);
    h->kind = 0;
    pthread_mutex_unlock(&lock);
    return 1;
}

/* ---- process memory -------------------------------------------------------------------------- */

EXPORT HANDLE OpenProcess(DWORD access, BOOL inherit, int pid)
{
    (void)access; (void)inherit;
    char path[64];
    snprintf(path, sizeof path, "/proc/%d/mem", pid);
    int fd = open(path, O_RDWR | O_CLOEXEC);
    if (fd < 0) return NULL;
    HANDLE h = new_handle(H_PROCESS, fd, NULL);
    if (!h) close(fd);
    return h;
}

static BOOL transfer(HANDLE process, uintptr_t address, void *buffer, size_t size, size_t *done, int write)
{
    size_t n = 0;
    int fd = process_fd(process);
    while (fd >= 0 && n < size) {
        ssize_t r = write ? pwrite(fd, (char *)buffer + n, size - n, (off_t)(address + n))
                          : pread(fd, (char *)buffer + n, size - n, (off_t)(address + n));
        if (r < 0 && errno == EINTR) continue;
        if (r <= 0) { if (r == 0) errno = EFAULT; break; }
        n += r;
    }
    if (done) *done = n;
    return fd >= 0 && n == size;
}

EXPORT BOOL ReadProcessMemory(HANDLE process, uintptr_t address, void *buffer, size_t size, size_t *read)
{
    return transfer(process, address, buffer, size, read, 0);
}

EXPORT BOOL WriteProcessMemory(HANDLE process, uintptr_t address, const void *buffer, size_t size, size_t *written)
{
    return transfer(process, address, (void *)buffer, size, written, 1);
}

/* /proc/<pid>/mem writes ignore page protection, so nothing to change. */
EXPORT BOOL VirtualProtectEx(HANDLE process, uintptr_t address, size_t size, DWORD newProtect, DWORD *oldProtect)
{
    (void)address; (void)size; (void)newProtect;
    if (process_fd(process) < 0) return 0;
    if (oldProtect) *oldProtect = 0x20; /* PAGE_EXECUTE_READ */
    return 1;
}

EXPORT uintptr_t VirtualAllocEx(HANDLE process, uintptr_t address, size_t size, DWORD type, DWORD protect)
{
    (void)address; (void)type; (void)protect;
    char request[64], reply[64];
    if (process_fd(process) < 0) return 0;
    snprintf(request, sizeof request, "ALLOC %zu", size);
    if (game_request(request, reply, sizeof reply) < 0) return 0;
    uintptr_t result = strtoul(reply, NULL, 16);
    if (!result) errno = ENOMEM;
    return result;
}

EXPORT BOOL VirtualFreeEx(HANDLE process, uintptr_t address, size_t size, DWORD type)
{
    (void)size; (void)type;
    char request[64], reply[16];
    if (process_fd(process) < 0) return 0;
    snprintf(request, sizeof request, "FREE %lx", (unsigned long)address);
    return game_request(request, reply, sizeof reply) == 0 && strcmp(reply, "1") == 0;
}

/* ---- remote threads -------------------------------------------------------------------------- */

/* Waits for the game's answer to THREAD: the exit code, or "-" when it could not run the code
 * (then the thread ends like one killed by an access violation). */
static void *remote_thread(void *arg)
{
    struct thread *t = arg;
    char reply[32];
    DWORD code = 0xC0000005; /* STATUS_ACCESS_VIOLATION */
    if (read_line(t->fd, reply, sizeof reply) == 0 && reply[0] != '-')
        code = (DWORD)strtoul(reply, NULL, 10);
    close(t->fd);
    pthread_mutex_lock(&lock);
    t->exit_code = code;
    t->done = 1;
    pthread_cond_broadcast(&t->done_cond);
    release_thread(t);
    pthread_mutex_unlock(&lock);
    return NULL;
}

EXPORT HANDLE CreateRemoteThread(HANDLE process, void *attributes, size_t stackSize, uintptr_t start,
                                 uintptr_t parameter, DWORD flags, DWORD *threadId)
{
    (void)attributes; (void)stackSize; (void)flags;
    static DWORD next_id = 0x1000;
    char request[64];
    if (process_fd(process) < 0) return NULL;
    snprintf(request, sizeof request, "THREAD %lx %lx", (unsigned long)start, (unsigned long)parameter);
    int fd = game_send(request);
    if (fd < 0) return NULL;
    struct thread *t = calloc(1, sizeof *t);
    pthread_condattr_t attr;
    pthread_condattr_init(&attr);
    pthread_condattr_setclock(&attr, CLOCK_MONOTONIC);
    pthread_cond_init(&t->done_cond, &attr);
    pthread_condattr_destroy(&attr);
    t->fd = fd;
    t->exit_code = 259; /* STILL_ACTIVE */
    t->refs = 2;        /* the handle and the waiting pthread */
    HANDLE h = new_handle(H_THREAD, -1, t);
    pthread_t pt;
    if (!h || pthread_create(&pt, NULL, remote_thread, t) != 0) {
        t->refs = 1;
        if (h) CloseHandle(h); else release_thread(t);
        close(fd);
        errno = EAGAIN;
        return NULL;
    }
    pthread_detach(pt);
    if (threadId) *threadId = __atomic_add_fetch(&next_id, 4, __ATOMIC_SEQ_CST);
    return h;
}

EXPORT DWORD WaitForSingleObject(HANDLE handle, DWORD milliseconds)
{
    struct timespec until;
    clock_gettime(CLOCK_MONOTONIC, &until);
    until.tv_sec += milliseconds / 1000;
    until.tv_nsec += (long)(milliseconds % 1000) * 1000000;
    if (until.tv_nsec >= 1000000000) { until.tv_sec++; until.tv_nsec -= 1000000000; }
    pthread_mutex_lock(&lock);
    struct handle *h = get_handle(handle, H_THREAD);
    if (!h) { pthread_mutex_unlock(&lock); errno = EBADF; return 0xFFFFFFFF; /* WAIT_FAILED */ }
    struct thread *t = h->thread;
    t->refs++;
    int rc = 0;
    while (!t->done && rc == 0)
        rc = milliseconds == 0xFFFFFFFF ? pthread_cond_wait(&t->done_cond, &lock)
                                        : pthread_cond_timedwait(&t->done_cond, &lock, &until);
    DWORD result = t->done ? 0 : 0x102; /* WAIT_OBJECT_0 / WAIT_TIMEOUT */
    release_thread(t);
    pthread_mutex_unlock(&lock);
    return result;
}

EXPORT BOOL GetExitCodeThread(HANDLE thread, DWORD *exitCode)
{
    pthread_mutex_lock(&lock);
    struct handle *h = get_handle(thread, H_THREAD);
    if (h && exitCode) *exitCode = h->thread->exit_code;
    pthread_mutex_unlock(&lock);
    if (!h) errno = EBADF;
    return h != NULL;
}

/* ---- modules --------------------------------------------------------------------------------- */

#define KERNEL32_BASE ((uintptr_t)0x7C800000)
#define LOADLIBRARYW_IN_GAME ((uintptr_t)0x7C80AEEB)

static int u16_equals_ascii_nocase(const char16_t *s, const char *ascii)
{
    for (; *s && *ascii; s++, ascii++) {
        unsigned a = *s, b = (unsigned char)*ascii;
        if (a >= 'A' && a <= 'Z') a += 0x20;
        if (b >= 'A' && b <= 'Z') b += 0x20;
        if (a != b) return 0;
    }
    return !*s && !*ascii;
}

EXPORT uintptr_t GetModuleHandleW(const char16_t *name)
{
    if (name && u16_equals_ascii_nocase(name, "kernel32.dll")) return KERNEL32_BASE;
    errno = ENOENT;
    return 0;
}

/* The stand-in menu of MelravelIngame.dll. */
static char menu_module; /* its address is the module handle */
static pthread_mutex_t menu_lock = PTHREAD_MUTEX_INITIALIZER;
static char *menu_player;
static int menu_open;

static void menu_set_player_name(const char16_t *name)
{
    char *copy = u16_to_utf8(name ? name : u"");
    pthread_mutex_lock(&menu_lock);
    free(menu_player);
    menu_player = copy;
    pthread_mutex_unlock(&menu_lock);
}

/* The menu's "Neustart" button: posts the registered restart message to all top-level windows. */
static void menu_post_restart(void)
{
    void *user32 = dlopen("libuser32.so", RTLD_NOW);
    unsigned (*reg)(const char16_t *) = user32 ? dlsym(user32, "RegisterWindowMessageW") : NULL;
    BOOL (*post)(void *, unsigned, uintptr_t, intptr_t) = user32 ? dlsym(user32, "PostMessageW") : NULL;
    fprintf(stderr, "[Ingame-Menü] Neustart\n");
    if (reg && post) post((void *)0xFFFF, reg(u"MELRAVEL_KEYBINDER_RESTART"), 0, 0);
}

/* Prints the page and player name, stays open until $WINSTUB_DIR/menu-close exists (deleted),
 * returns 0; $WINSTUB_DIR/menu-restart presses its restart button (the window closes 1 s later).
 * A call while the window is open only shows the new page. */
static int menu_open_window(const char16_t *page)
{
    char *p = u16_to_utf8(page ? page : u"");
    pthread_mutex_lock(&menu_lock);
    int already = menu_open;
    menu_open = 1;
    fprintf(stderr, "[Ingame-Menü] Seite \"%s\", Spieler \"%s\"\n", p, menu_player ? menu_player : "");
    pthread_mutex_unlock(&menu_lock);
    free(p);
    if (already) return 0;
    char path[4096];
    snprintf(path, sizeof path, "%s/menu-close", winstub_dir());
    char restart[4096];
    snprintf(restart, sizeof restart, "%s/menu-restart", winstub_dir());
    /* A real menu window goes with the binder that its restart replaces; under Mono that process
     * cannot end while this thread waits here, so the window closes 1 s after the restart button. */
    int closing = 0;
    while (unlink(path) != 0) {
        if (unlink(restart) == 0) { menu_post_restart(); closing = 10; }
        else if (closing && --closing == 0) break;
        struct timespec ts = { 0, 100 * 1000000 };
        nanosleep(&ts, NULL);
    }
    pthread_mutex_lock(&menu_lock);
    menu_open = 0;
    pthread_mutex_unlock(&menu_lock);
    fprintf(stderr, "[Ingame-Menü] geschlossen\n");
    return 0;
}

EXPORT void *LoadLibraryW(const char16_t *path)
{
    char *p = u16_to_utf8(path);
    const char *base = p ? strrchr(p, '/') : NULL;
    base = base ? base + 1 : p;
    struct stat st;
    int ok = p && strcasecmp(base, "MelravelIngame.dll") == 0 && stat(p, &st) == 0;
    free(p);
    if (!ok) { errno = ENOENT; return NULL; }
    return &menu_module;
}

EXPORT BOOL FreeLibrary(void *module)
{
    (void)module;
    return 1;
}

EXPORT uintptr_t GetProcAddress(uintptr_t module, const char *name)
{
    if (module == KERNEL32_BASE && name && strcmp(name, "LoadLibraryW") == 0) return LOADLIBRARYW_IN_GAME;
    if (module == (uintptr_t)&menu_module && name) {
        if (strcmp(name, "_MelravelOpenMenuWindow@4") == 0) return (uintptr_t)menu_open_window;
        if (strcmp(name, "_MelravelSetMenuPlayerName@4") == 0) return (uintptr_t)menu_set_player_name;
    }
    errno = ENOENT;
    return 0;
}
