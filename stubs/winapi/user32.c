/* Stand-in for user32.dll under Mono on Linux (libuser32.so): the foreground window, held keys,
 * the German keyboard layout, the low-level keyboard hook and key input, all answered by the
 * GTA:SA:MP stand-in over $WINSTUB_DIR/game.sock; window message ids; PostMessageW to
 * HWND_BROADCAST through the X display.
 * Only what the binder calls. */
#include "winapi.h"
#include "layout_de.h"

#include <X11/Xlib.h>

#include <errno.h>
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <sys/stat.h>
#include <sys/un.h>
#include <time.h>
#include <unistd.h>

#define HWND_DESKTOP_STUB ((void *)(intptr_t)1)
#define HKL_GERMAN ((void *)(intptr_t)0x04070407)

/* ---- windows and keys ------------------------------------------------------------------------ */

static long game_number(const char *request)
{
    char reply[64];
    if (game_request(request, reply, sizeof reply) < 0) return -1;
    return strtol(reply, NULL, 10);
}

EXPORT void *GetForegroundWindow(void)
{
    long pid = game_number("FOCUS");
    return pid > 0 ? (void *)(intptr_t)pid : HWND_DESKTOP_STUB;
}

/* The game's window handle is its pid; (HWND)1 is the desktop, owned by the calling process. */
EXPORT DWORD GetWindowThreadProcessId(void *window, DWORD *processId)
{
    intptr_t h = (intptr_t)window;
    DWORD pid = h == 1 ? (DWORD)getpid() : h > 1 ? (DWORD)h : 0;
    if (processId) *processId = pid;
    if (!pid) errno = EINVAL;
    return pid;
}

EXPORT int GetWindowTextW(void *window, char16_t *text, int maxCount)
{
    static const char title[] = "GTA:SA:MP";
    int n = 0;
    if ((intptr_t)window <= 1 || maxCount <= 0) {
        if (maxCount > 0) text[0] = 0;
        return 0;
    }
    for (; title[n] && n < maxCount - 1; n++) text[n] = title[n];
    text[n] = 0;
    return n;
}

EXPORT short GetAsyncKeyState(int vk)
{
    char request[32];
    snprintf(request, sizeof request, "KEYSTATE %d", vk);
    return game_number(request) == 1 ? (short)0x8000 : 0;
}

/* ---- German keyboard layout ------------------------------------------------------------------ */

EXPORT void *GetKeyboardLayout(DWORD threadId)
{
    (void)threadId;
    return HKL_GERMAN;
}

EXPORT short VkKeyScanExW(char16_t ch, void *layout)
{
    (void)layout;
    switch (ch) {
    case '\b': return 0x08;
    case '\t': return 0x09;
    case '\r': return 0x0D;
    case 0x1B: return 0x1B;
    }
    int mods, vk = de_vk_for_char(ch, &mods);
    return vk < 0 ? -1 : (short)(vk | mods << 8);
}

/* Scan codes (set 1) of the German keyboard; keys without a left/right variant first. */
static const struct { unsigned char vk, scan; } scans[] = {
    { 0x1B, 0x01 }, { '1', 0x02 }, { '2', 0x03 }, { '3', 0x04 }, { '4', 0x05 }, { '5', 0x06 },
    { '6', 0x07 }, { '7', 0x08 }, { '8', 0x09 }, { '9', 0x0A }, { '0', 0x0B }, { 0xDB, 0x0C },
    { 0xDD, 0x0D }, { 0x08, 0x0E }, { 0x09, 0x0F }, { 'Q', 0x10 }, { 'W', 0x11 }, { 'E', 0x12 },
    { 'R', 0x13 }, { 'T', 0x14 }, { 'Z', 0x15 }, { 'U', 0x16 }, { 'I', 0x17 }, { 'O', 0x18 },
    { 'P', 0x19 }, { 0xBA, 0x1A }, { 0xBB, 0x1B }, { 0x0D, 0x1C }, { 0x11, 0x1D }, { 'A', 0x1E },
    { 'S', 0x1F }, { 'D', 0x20 }, { 'F', 0x21 }, { 'G', 0x22 }, { 'H', 0x23 }, { 'J', 0x24 },
    { 'K', 0x25 }, { 'L', 0x26 }, { 0xC0, 0x27 }, { 0xDE, 0x28 }, { 0xDC, 0x29 }, { 0x10, 0x2A },
    { 0xBF, 0x2B }, { 'Y', 0x2C }, { 'X', 0x2D }, { 'C', 0x2E }, { 'V', 0x2F }, { 'B', 0x30 },
    { 'N', 0x31 }, { 'M', 0x32 }, { 0xBC, 0x33 }, { 0xBE, 0x34 }, { 0xBD, 0x35 }, { 0x6A, 0x37 },
    { 0x12, 0x38 }, { 0x20, 0x39 }, { 0x14, 0x3A }, { 0x70, 0x3B }, { 0x71, 0x3C }, { 0x72, 0x3D },
    { 0x73, 0x3E }, { 0x74, 0x3F }, { 0x75, 0x40 }, { 0x76, 0x41 }, { 0x77, 0x42 }, { 0x78, 0x43 },
    { 0x79, 0x44 }, { 0x90, 0x45 }, { 0x91, 0x46 }, { 0x24, 0x47 }, { 0x26, 0x48 }, { 0x21, 0x49 },
    { 0x6D, 0x4A }, { 0x25, 0x4B }, { 0x0C, 0x4C }, { 0x27, 0x4D }, { 0x6B, 0x4E }, { 0x23, 0x4F },
    { 0x28, 0x50 }, { 0x22, 0x51 }, { 0x2D, 0x52 }, { 0x2E, 0x53 }, { 0xE2, 0x56 }, { 0x7A, 0x57 },
    { 0x7B, 0x58 }, { 0x13, 0x45 }, { 0x6F, 0x35 }, { 0x67, 0x47 }, { 0x68, 0x48 }, { 0x69, 0x49 },
    { 0x64, 0x4B }, { 0x65, 0x4C }, { 0x66, 0x4D }, { 0x61, 0x4F }, { 0x62, 0x50 }, { 0x63, 0x51 },
    { 0x60, 0x52 }, { 0x6E, 0x53 }, { 0xA0, 0x2A }, { 0xA1, 0x36 }, { 0xA2, 0x1D }, { 0xA3, 0x1D },
    { 0xA4, 0x38 }, { 0xA5, 0x38 }, { 0x5B, 0x5B }, { 0x5C, 0x5C }, { 0x5D, 0x5D },
};

EXPORT unsigned MapVirtualKeyExW(unsigned code, unsigned mapType, void *layout)
{
    (void)layout;
    unsigned n = sizeof scans / sizeof scans[0];
    switch (mapType) {
    case 0: /* MAPVK_VK_TO_VSC */
        for (unsigned i = 0; i < n; i++) if (scans[i].vk == code) return scans[i].scan;
        return 0;
    case 1: /* MAPVK_VSC_TO_VK */
        if (code == 0x36) return 0x10;
        for (unsigned i = 0; i < n; i++) if (scans[i].scan == code) return scans[i].vk;
        return 0;
    case 2: { /* MAPVK_VK_TO_CHAR: unshifted character, letters upper case, dead keys top bit */
        unsigned ch = code == 0x08 || code == 0x09 || code == 0x0D || code == 0x1B ? code
                    : de_char_for_vk((int)code, 0, 0);
        if (ch >= 'a' && ch <= 'z') ch -= 0x20;
        if (code == 0xDC || code == 0xDD) ch |= 0x80000000u;
        return ch;
    }
    }
    return 0;
}

EXPORT int ToUnicodeEx(unsigned vk, unsigned scanCode, const unsigned char *keyState, char16_t *buffer,
                       int bufferSize, unsigned flags, void *layout)
{
    (void)flags; (void)layout;
    if (scanCode & 0x8000) return 0; /* key up */
    int shift = keyState[0x10] & 0x80, ctrl = keyState[0x11] & 0x80, alt = keyState[0x12] & 0x80;
    unsigned ch = 0;
    if (vk == 0x08 || vk == 0x09 || vk == 0x0D || vk == 0x1B) ch = ctrl && alt ? 0 : vk;
    else if (ctrl && !alt) ch = vk >= 'A' && vk <= 'Z' ? vk - 0x40 : vk == 0x20 ? 0x20 : 0;
    else ch = de_char_for_vk((int)vk, shift, ctrl && alt);
    if (!ch || bufferSize <= 0) return 0;
    buffer[0] = (char16_t)ch;
    if (bufferSize > 1) buffer[1] = 0;
    return 1;
}

/* ---- low-level keyboard hook ----------------------------------------------------------------- */

typedef intptr_t (*HOOKPROC)(int code, uintptr_t wParam, void *lParam);

typedef struct {
    uint32_t vkCode, scanCode, flags, time;
    uintptr_t dwExtraInfo;
} KBDLLHOOKSTRUCT;

struct hook {
    int fd;
    volatile int stop;
    HOOKPROC proc;
    char path[108];
    struct hook *next;
};

static pthread_mutex_t hooks_lock = PTHREAD_MUTEX_INITIALIZER;
static struct hook *hooks;
static int hook_counter;

static uint32_t tick_count(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return (uint32_t)(ts.tv_sec * 1000 + ts.tv_nsec / 1000000);
}

/* Answers the game's KEY requests by calling the hook procedure on this thread. */
static void *hook_thread(void *arg)
{
    struct hook *h = arg;
    for (;;) {
        int c = accept(h->fd, NULL, NULL);
        if (c < 0) {
            if (h->stop) break;
            if (errno == EINTR || errno == ECONNABORTED) continue;
            break;
        }
        char line[128];
        while (read_line(c, line, sizeof line) == 0) {
            char *p = line;
            if (strncmp(p, "KEY ", 4) != 0) break;
            p += 4;
            unsigned long wParam = strtoul(p, &p, 0);
            KBDLLHOOKSTRUCT s = { 0 };
            s.vkCode = strtoul(p, &p, 0);
            s.scanCode = strtoul(p, &p, 0);
            s.flags = strtoul(p, &p, 0);
            s.time = tick_count();
            intptr_t result = h->stop ? 0 : h->proc(0, wParam, &s);
            char reply[32];
            int len = snprintf(reply, sizeof reply, "%ld\n", (long)result);
            if (send(c, reply, len, MSG_NOSIGNAL) != len) break;
        }
        close(c);
    }
    close(h->fd);
    free(h);
    return NULL;
}

EXPORT void *SetWindowsHookExW(int idHook, HOOKPROC proc, void *module, DWORD threadId)
{
    (void)module; (void)threadId;
    if (idHook != 13 || !proc) { errno = EINVAL; return NULL; }
    mkdir(winstub_dir(), 0777);
    struct hook *h = calloc(1, sizeof *h);
    h->proc = proc;
    pthread_mutex_lock(&hooks_lock);
    int n = ++hook_counter;
    pthread_mutex_unlock(&hooks_lock);
    struct sockaddr_un addr = { .sun_family = AF_UNIX };
    snprintf(h->path, sizeof h->path, "%s/hook-%d-%d.sock", winstub_dir(), (int)getpid(), n);
    strcpy(addr.sun_path, h->path);
    unlink(h->path);
    h->fd = socket(AF_UNIX, SOCK_STREAM | SOCK_CLOEXEC, 0);
    pthread_t t;
    if (h->fd < 0 || bind(h->fd, (struct sockaddr *)&addr, sizeof addr) < 0 || listen(h->fd, 16) < 0
        || pthread_create(&t, NULL, hook_thread, h) != 0) {
        int e = errno;
        if (h->fd >= 0) close(h->fd);
        unlink(h->path);
        free(h);
        errno = e;
        return NULL;
    }
    pthread_detach(t);
    pthread_mutex_lock(&hooks_lock);
    h->next = hooks;
    hooks = h;
    pthread_mutex_unlock(&hooks_lock);
    return h;
}

EXPORT BOOL UnhookWindowsHookEx(void *hook)
{
    pthread_mutex_lock(&hooks_lock);
    struct hook **pp = &hooks;
    while (*pp && *pp != hook) pp = &(*pp)->next;
    struct hook *h = *pp;
    if (h) *pp = h->next;
    pthread_mutex_unlock(&hooks_lock);
    if (!h) { errno = EINVAL; return 0; }
    unlink(h->path);
    h->stop = 1;
    /* wakes the accept() of the hook thread, which then closes and frees the hook */
    shutdown(h->fd, SHUT_RDWR);
    return 1;
}

EXPORT intptr_t CallNextHookEx(void *hook, int code, uintptr_t wParam, void *lParam)
{
    (void)hook; (void)code; (void)wParam; (void)lParam;
    return 0;
}

/* ---- key input ------------------------------------------------------------------------------- */

static int send_key(unsigned vk, unsigned scan, unsigned flags)
{
    char request[64], reply[16];
    snprintf(request, sizeof request, "INPUT %u %u %u", vk, scan, flags);
    return game_request(request, reply, sizeof reply);
}

/* INPUT on x86_64: uint32 type at 0, KEYBDINPUT at 8 (uint16 wVk, uint16 wScan, uint32 dwFlags). */
EXPORT unsigned SendInput(unsigned count, const unsigned char *inputs, int size)
{
    if (size < 24) { errno = EINVAL; return 0; }
    unsigned sent = 0;
    for (; sent < count; sent++) {
        const unsigned char *in = inputs + (size_t)sent * size;
        uint32_t type, flags;
        uint16_t vk, scan;
        memcpy(&type, in, 4);
        memcpy(&vk, in + 8, 2);
        memcpy(&scan, in + 10, 2);
        memcpy(&flags, in + 12, 4);
        if (type == 1 && send_key(vk, scan, flags) < 0) break;
    }
    return sent;
}

/* ---- window messages ------------------------------------------------------------------------- */

/* Same name (any case) -> same id in every process. */
EXPORT unsigned RegisterWindowMessageW(const char16_t *name)
{
    if (!name || !*name) { errno = EINVAL; return 0; }
    uint32_t hash = 2166136261u;
    for (; *name; name++) {
        unsigned c = *name;
        if (c >= 'a' && c <= 'z') c -= 0x20;
        hash = (hash ^ (c & 0xFF)) * 16777619u;
        hash = (hash ^ (c >> 8)) * 16777619u;
    }
    return 0xC000 + hash % 0x3FFF;
}

/* Posting to HWND_BROADCAST reaches the top-level windows of the X display: each window below a
 * top-level window gets a client message in the form in which Mono's Windows Forms passes posted
 * messages (_SWF_PostMessageAtom: window, message, wParam, lParam). Other targets only print. */
EXPORT BOOL PostMessageW(void *window, unsigned message, uintptr_t wParam, intptr_t lParam)
{
    fprintf(stderr, "[user32] PostMessageW(0x%lX, 0x%X, %lu, %ld)\n", (unsigned long)(uintptr_t)window, message,
            (unsigned long)wParam, (long)lParam);
    if ((uintptr_t)window != 0xFFFF) return 1;
    Display *display = XOpenDisplay(NULL);
    if (!display) { errno = ENOTCONN; return 0; }
    Atom post = XInternAtom(display, "_SWF_PostMessageAtom", False);
    Window root, parent, *tops = NULL, *kids;
    unsigned count = 0, kidCount;
    XQueryTree(display, DefaultRootWindow(display), &root, &parent, &tops, &count);
    for (unsigned i = 0; i < count; i++) {
        if (!XQueryTree(display, tops[i], &root, &parent, &kids, &kidCount)) continue;
        for (unsigned k = 0; k < kidCount; k++) {
            XEvent e = { 0 };
            e.xclient.type = ClientMessage;
            e.xclient.window = kids[k];
            e.xclient.message_type = post;
            e.xclient.format = 32;
            e.xclient.data.l[0] = (long)kids[k];
            e.xclient.data.l[1] = (long)message;
            e.xclient.data.l[2] = (long)wParam;
            e.xclient.data.l[3] = (long)lParam;
            XSendEvent(display, kids[k], False, NoEventMask, &e);
        }
        if (kids) XFree(kids);
    }
    if (tops) XFree(tops);
    XCloseDisplay(display);
    return 1;
}
