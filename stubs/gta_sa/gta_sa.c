/* Stand-in for GTA:SA:MP (gta_sa.exe with samp.dll of SA-MP 0.3.7-R1) on Linux, for the binder
 * under Mono. No game and no server: it lays out, at the 32-bit addresses the binder reads, the
 * memory of the game and of samp.dll (R1), runs the SA-MP functions the binder calls through its
 * remote-thread call stub, handles the chat input and writes the SA-MP chat log. The tester plays
 * the player and the server on the console (stdin, one command a line; `help` lists them).
 * The Windows API stand-in (stubs/winapi) talks to it over $WINSTUB_DIR/game.sock; key events go
 * to the binder's low-level keyboard hooks on $WINSTUB_DIR/hook-*.sock first (README.md). */
#define _GNU_SOURCE
#include <ctype.h>
#include <dirent.h>
#include <errno.h>
#include <fcntl.h>
#include <limits.h>
#include <pthread.h>
#include <signal.h>
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/mman.h>
#include <sys/socket.h>
#include <sys/stat.h>
#include <sys/time.h>
#include <sys/un.h>
#include <time.h>
#include <unistd.h>

#include "../winapi/charset.h"
#include "../winapi/layout_de.h"

#ifndef MAP_FIXED_NOREPLACE
#define MAP_FIXED_NOREPLACE 0x100000
#endif

/* ---- Address space (README.md: samp.dll file mapping, gta_sa.exe static data, heap arena) ---- */
#define SAMP_BASE   0x10000000u
#define SAMP_SIZE   0x00300000u
#define GTA_START   0x00400000u
#define GTA_END     0x01000000u
#define ARENA       0x02000000u
#define ARENA_SIZE  0x01000000u
#define LIB_AREA    0x30000000u      /* files loaded by LoadLibraryW */
#define LOADLIBRARYW 0x7C80AEEBu

/* SampOffsets, R1 column */
#define O_IN_CHAT_PTR      0x21A10Cu
#define O_IN_CHAT_FLAG     0x55u
#define O_USERNAME         0x219A6Fu
#define O_CHAT_INFO_PTR    0x21A0E4u
#define O_DIALOG_PTR       0x21A0B8u
#define O_INFO_PTR         0x21A0F8u
#define F_SEND_COMMAND     0x65C60u
#define F_SEND_SAY         0x57F0u
#define F_ADD_TO_CHAT      0x64520u
#define F_SHOW_DIALOG      0x6B9C0u
#define F_UPDATE_SCOREBOARD 0x8A10u
#define F_SET_CHECKPOINT   0x9D340u
#define FPS_PATCH_SITE     0x9D9D0u
#define SHOW_DIALOG_STORE  0x1B4u        /* the one `mov dword ptr [esi+28h],1` in ShowDialog */
#define POOLS_OFF          0x3CDu
#define PLAYER_POOL_OFF    0x18u
#define GANGZONE_POOL_OFF  0x08u
#define LOCAL_ID_OFF       0x04u
#define LOCAL_PING_OFF     0x26u
#define LOCAL_SCORE_OFF    0x2Au
#define REMOTE_OFF         0x2Eu
#define REMOTE_NAMELEN_OFF 0x1Cu
#define REMOTE_NAME_OFF    0x0Cu
#define REMOTE_DATA_OFF    0x00u
#define REMOTE_DATA_ACTOR  0x00u
#define ACTOR_PED          676u
#define CP_ACTIVE_OFF      0x24u
#define MAX_PLAYERS        1004
#define D_LIST 28u
#define D_OPEN 40u
#define D_STYLE 44u
#define D_ID 48u
#define D_TEXT 52u
#define D_CAPTION 64u
#define D_SERVERSIDE 129u
#define LIST_INDEX 1091u

/* GtaAddresses and the fixed reads of GameState / PedPool */
#define G_MONEY       0x00B7CE54u
#define G_PED_PTR     0x00B6F5F0u
#define G_POSITION    0x00B6F2E4u
#define G_INTERIOR    0x00A4ACE8u
#define G_MENU        0x00BA67A4u
#define G_VEHICLE_PTR 0x00BA18FCu
#define G_GAMETEXT    0x00BAAD40u     /* four texts, 0x80 apart */
#define G_PED_POOL    0x00B74490u
#define PED_SIZE      1988u
#define PED_SLOTS     140
#define PED_SKIN      0x22u
#define PED_STATE     1328u
#define PED_HEALTH    0x540u
#define PED_ARMOR     0x548u
#define PED_WEAPON    1888u
#define PED_DAMAGER   1892u
#define V_MODEL  0x22u
#define V_SPEED  0x44u
#define V_ENGINE 0x428u
#define V_DRIVER 0x460u
#define V_HEALTH 0x4C0u
#define V_LOCKED 0x4F8u
#define V_LIGHTS 0x584u
#define V_TYPE   0x590u

#define VK_PACKET 0xE7
#define CHAT_MAX 128

/* ---------------------------------------------------------------- memory access */
static inline void *P(uint32_t a) { return (void *)(uintptr_t)a; }
static uint32_t rd32(uint32_t a) { uint32_t v; memcpy(&v, P(a), 4); return v; }
static void wr32(uint32_t a, uint32_t v) { memcpy(P(a), &v, 4); }
static void wr16(uint32_t a, uint16_t v) { memcpy(P(a), &v, 2); }
static uint16_t rd16(uint32_t a) { uint16_t v; memcpy(&v, P(a), 2); return v; }
static float rdf(uint32_t a) { float v; memcpy(&v, P(a), 4); return v; }
static void wrf(uint32_t a, float v) { memcpy(P(a), &v, 4); }

struct region { uint32_t start, end; };
static struct region regions[64];
static int nregions;
static uint32_t lib_next = LIB_AREA;

/* True when [a, a+len) lies inside memory this process has mapped at a 32-bit address. */
static int valid(uint32_t a, uint32_t len)
{
    for (int i = 0; i < nregions; i++)
        if (a >= regions[i].start && a < regions[i].end && len <= regions[i].end - a) return 1;
    return 0;
}

/* C string at a game address, at most max bytes; "" when the address is not mapped. */
static void read_str(uint32_t a, char *out, size_t max)
{
    size_t n = 0;
    while (n + 1 < max && valid(a + n, 1) && ((char *)P(a))[n]) { out[n] = ((char *)P(a))[n]; n++; }
    out[n] = 0;
}

/* ---------------------------------------------------------------- heap arena */
/* First fit over the arena: game structs and ALLOC requests alike. */
struct block { uint32_t addr, size; int used; struct block *next; };
static struct block *blocks;

static uint32_t arena_alloc(uint32_t size)
{
    if (size == 0 || size > ARENA_SIZE) return 0;
    size = (size + 15) & ~15u;
    for (struct block *b = blocks; b; b = b->next) {
        if (b->used || b->size < size) continue;
        if (b->size > size) {
            struct block *rest = malloc(sizeof *rest);
            rest->addr = b->addr + size; rest->size = b->size - size; rest->used = 0; rest->next = b->next;
            b->next = rest; b->size = size;
        }
        b->used = 1;
        memset(P(b->addr), 0, size);
        return b->addr;
    }
    return 0;
}

static void arena_free(uint32_t addr)
{
    for (struct block *b = blocks; b; b = b->next) {
        if (b->addr != addr || !b->used) continue;
        b->used = 0;
        for (struct block *c = blocks; c; c = c->next)      /* merge free neighbours */
            while (!c->used && c->next && !c->next->used) {
                struct block *n = c->next;
                c->size += n->size; c->next = n->next; free(n);
            }
        return;
    }
}

/* ---------------------------------------------------------------- state */
static pthread_mutex_t g_state = PTHREAD_MUTEX_INITIALIZER;   /* game state and memory */
static pthread_mutex_t g_input = PTHREAD_MUTEX_INITIALIZER;   /* one key event at a time */
static pthread_mutex_t g_print = PTHREAD_MUTEX_INITIALIZER;

static char dir_path[1024], sock_path[PATH_MAX], pid_path[PATH_MAX], chatlog_path[PATH_MAX];
static int listen_fd = -1;

static uint32_t chatinfo, misc, dialog, dlg_list, dlg_text, netinfo, pools, playerpool, zonepool;
static uint32_t pedpool_head, ped_items, ped_flags, vehicle, local_ped;

static int focus = 1;
static unsigned char held[256];
static int chat_open;
static char input[CHAT_MAX + 1];       /* chat input line, Windows-1252 */
static char last_sent[CHAT_MAX + 1];
static int input_dirty;
static char dlg_input[CHAT_MAX + 1];   /* text of an input dialog */

static uint32_t players[MAX_PLAYERS];   /* remote player slot structs, 0 = none */

struct rule { char *text; char *command; struct rule *next; };
static struct rule *rules;

/* work for the game loop thread: injected keys and commands from `on` rules */
struct work { int vk, scan, flags; char *command; struct work *next; };
static struct work *work_head, *work_tail;
static pthread_mutex_t g_work = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t work_cond = PTHREAD_COND_INITIALIZER;

static void quit_game(int code);
static void exec_command(char *line);

static void queue_work(struct work *w)
{
    pthread_mutex_lock(&g_work);
    if (work_tail) work_tail->next = w; else work_head = w;
    work_tail = w;
    pthread_cond_signal(&work_cond);
    pthread_mutex_unlock(&g_work);
}

/* ---------------------------------------------------------------- text helpers */
/* Next code point of a UTF-8 string (invalid bytes count as Windows-1252). */
static uint32_t next_utf8(const char **sp)
{
    const unsigned char *s = (const unsigned char *)*sp;
    uint32_t c = *s;
    int n = c >= 0xF0 && c < 0xF8 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
    if (c >= 0x80 && n) {
        uint32_t v = c & (0x3F >> n);
        int i;
        for (i = 1; i <= n && (s[i] & 0xC0) == 0x80; i++) v = v << 6 | (s[i] & 0x3F);
        if (i > n) { *sp += n + 1; return v; }
    }
    *sp += 1;
    return from_1252((unsigned char)c);
}

/* Windows-1252 -> UTF-8 (static buffers in turn, for printing) */
static const char *u8(const char *ansi)
{
    static __thread char bufs[4][16384];
    static __thread int k;
    char *out = bufs[k = (k + 1) & 3], *p = out;
    for (const unsigned char *s = (const unsigned char *)ansi; *s && p < out + sizeof bufs[0] - 5; s++)
        p = put_utf8(p, from_1252(*s));
    *p = 0;
    return out;
}

/* UTF-8 -> Windows-1252 into out (cap bytes with NUL) */
static void to_ansi(const char *utf8, char *out, size_t cap)
{
    size_t n = 0;
    while (*utf8 && n + 1 < cap) out[n++] = (char)to_1252(next_utf8(&utf8));
    out[n] = 0;
}

static void out(const char *fmt, ...)
{
    va_list ap;
    va_start(ap, fmt);
    pthread_mutex_lock(&g_print);
    vprintf(fmt, ap);
    putchar('\n');
    fflush(stdout);
    pthread_mutex_unlock(&g_print);
    va_end(ap);
}

/* ---------------------------------------------------------------- keys: names and scan codes */
static const struct { const char *name; int vk; } key_names[] = {
    { "LButton", 0x01 }, { "RButton", 0x02 }, { "MButton", 0x04 }, { "XButton1", 0x05 }, { "XButton2", 0x06 },
    { "Backspace", 0x08 }, { "BS", 0x08 }, { "Tab", 0x09 }, { "Enter", 0x0D }, { "Return", 0x0D },
    { "Shift", 0xA0 }, { "LShift", 0xA0 }, { "RShift", 0xA1 }, { "Ctrl", 0xA2 }, { "Control", 0xA2 },
    { "Strg", 0xA2 }, { "LCtrl", 0xA2 }, { "RCtrl", 0xA3 }, { "Alt", 0xA4 }, { "LAlt", 0xA4 },
    { "RAlt", 0xA5 }, { "AltGr", 0xA5 }, { "LWin", 0x5B }, { "Win", 0x5B }, { "RWin", 0x5C }, { "Apps", 0x5D },
    { "Pause", 0x13 }, { "CapsLock", 0x14 }, { "Esc", 0x1B }, { "Escape", 0x1B }, { "Space", 0x20 },
    { "PgUp", 0x21 }, { "PgDn", 0x22 }, { "End", 0x23 }, { "Home", 0x24 }, { "Left", 0x25 }, { "Up", 0x26 },
    { "Right", 0x27 }, { "Down", 0x28 }, { "PrintScreen", 0x2C }, { "Insert", 0x2D }, { "Ins", 0x2D },
    { "Delete", 0x2E }, { "Del", 0x2E }, { "NumpadMult", 0x6A }, { "NumpadAdd", 0x6B }, { "NumpadSub", 0x6D },
    { "NumpadDot", 0x6E }, { "NumpadDiv", 0x6F }, { "NumLock", 0x90 }, { "ScrollLock", 0x91 },
    { "Packet", VK_PACKET },
};
#define NKEYNAMES (int)(sizeof key_names / sizeof key_names[0])

static const unsigned char scan_of[256] = {
    [0x1B] = 0x01, ['1'] = 0x02, ['2'] = 0x03, ['3'] = 0x04, ['4'] = 0x05, ['5'] = 0x06, ['6'] = 0x07,
    ['7'] = 0x08, ['8'] = 0x09, ['9'] = 0x0A, ['0'] = 0x0B, [0xDB] = 0x0C, [0xDD] = 0x0D, [0x08] = 0x0E,
    [0x09] = 0x0F, ['Q'] = 0x10, ['W'] = 0x11, ['E'] = 0x12, ['R'] = 0x13, ['T'] = 0x14, ['Z'] = 0x15,
    ['U'] = 0x16, ['I'] = 0x17, ['O'] = 0x18, ['P'] = 0x19, [0xBA] = 0x1A, [0xBB] = 0x1B, [0x0D] = 0x1C,
    [0xA2] = 0x1D, [0xA3] = 0x1D, ['A'] = 0x1E, ['S'] = 0x1F, ['D'] = 0x20, ['F'] = 0x21, ['G'] = 0x22,
    ['H'] = 0x23, ['J'] = 0x24, ['K'] = 0x25, ['L'] = 0x26, [0xC0] = 0x27, [0xDE] = 0x28, [0xDC] = 0x29,
    [0xA0] = 0x2A, [0xBF] = 0x2B, ['Y'] = 0x2C, ['X'] = 0x2D, ['C'] = 0x2E, ['V'] = 0x2F, ['B'] = 0x30,
    ['N'] = 0x31, ['M'] = 0x32, [0xBC] = 0x33, [0xBE] = 0x34, [0xBD] = 0x35, [0xA1] = 0x36, [0x6A] = 0x37,
    [0xA4] = 0x38, [0xA5] = 0x38, [0x20] = 0x39, [0x14] = 0x3A, [0x70] = 0x3B, [0x71] = 0x3C, [0x72] = 0x3D,
    [0x73] = 0x3E, [0x74] = 0x3F, [0x75] = 0x40, [0x76] = 0x41, [0x77] = 0x42, [0x78] = 0x43, [0x79] = 0x44,
    [0x90] = 0x45, [0x91] = 0x46, [0x67] = 0x47, [0x68] = 0x48, [0x69] = 0x49, [0x6D] = 0x4A, [0x64] = 0x4B,
    [0x65] = 0x4C, [0x66] = 0x4D, [0x6B] = 0x4E, [0x61] = 0x4F, [0x62] = 0x50, [0x63] = 0x51, [0x60] = 0x52,
    [0x6E] = 0x53, [0xE2] = 0x56, [0x7A] = 0x57, [0x7B] = 0x58, [0x24] = 0x47, [0x26] = 0x48, [0x21] = 0x49,
    [0x25] = 0x4B, [0x27] = 0x4D, [0x23] = 0x4F, [0x28] = 0x50, [0x22] = 0x51, [0x2D] = 0x52, [0x2E] = 0x53,
    [0x6F] = 0x35, [0x5B] = 0x5B, [0x5C] = 0x5C, [0x5D] = 0x5D, [0x13] = 0x45,
};

static int is_extended(int vk)
{
    return (vk >= 0x21 && vk <= 0x28) || vk == 0x2D || vk == 0x2E || vk == 0xA3 || vk == 0xA5 ||
           vk == 0x6F || vk == 0x5B || vk == 0x5C || vk == 0x5D || vk == 0x90;
}

static int is_mouse(int vk) { return vk == 1 || vk == 2 || (vk >= 4 && vk <= 6); }

static void vk_name(int vk, char *buf, size_t cap)
{
    if (vk >= 0x70 && vk <= 0x87) { snprintf(buf, cap, "F%d", vk - 0x6F); return; }
    if (vk >= 0x60 && vk <= 0x69) { snprintf(buf, cap, "Numpad%d", vk - 0x60); return; }
    if ((vk >= 'A' && vk <= 'Z') || (vk >= '0' && vk <= '9')) { snprintf(buf, cap, "%c", vk); return; }
    for (int i = 0; i < NKEYNAMES; i++)
        if (key_names[i].vk == vk) { snprintf(buf, cap, "%s", key_names[i].name); return; }
    unsigned c = de_char_for_vk(vk, 0, 0);
    if (c > 0x20) { char *e = put_utf8(buf, c); *e = 0; return; }
    snprintf(buf, cap, "vk%02X", vk);
}

/* "F5", "Enter", "vk74", "0x74", "t", "ä", "/"; *mods gets the layout's modifiers for characters
 * (bits 1 Shift, 2 Ctrl, 4 Alt). -1 when unknown. */
static int parse_key(const char *s, int *mods)
{
    *mods = 0;
    if (!*s) return -1;
    if ((s[0] == 'v' || s[0] == 'V') && (s[1] == 'k' || s[1] == 'K') && isxdigit((unsigned char)s[2]))
        return (int)strtol(s + 2, NULL, 16) & 0xFF;
    if (s[0] == '0' && (s[1] == 'x' || s[1] == 'X') && s[2]) return (int)strtol(s + 2, NULL, 16) & 0xFF;
    if ((s[0] == 'F' || s[0] == 'f') && isdigit((unsigned char)s[1])) {
        int n = atoi(s + 1);
        if (n >= 1 && n <= 24) return 0x6F + n;
    }
    if (!strncasecmp(s, "Numpad", 6) && isdigit((unsigned char)s[6]) && !s[7]) return 0x60 + s[6] - '0';
    for (int i = 0; i < NKEYNAMES; i++) if (!strcasecmp(s, key_names[i].name)) return key_names[i].vk;
    const char *p = s;
    uint32_t c = next_utf8(&p);
    if (*p) return -1;
    if (c < 0x80 && isalpha((int)c)) return toupper((int)c);   /* letters: the key, not Shift+key */
    return de_vk_for_char(c, mods);
}

/* ---------------------------------------------------------------- chat log and chat */
static void chatlog_append(const char *ansi)
{
    time_t t = time(NULL);
    struct tm tm;
    localtime_r(&t, &tm);
    FILE *f = fopen(chatlog_path, "ab");
    if (!f) { out("[Fehler] Chatlog %s: %s", chatlog_path, strerror(errno)); return; }
    fprintf(f, "[%02d:%02d:%02d] %s\r\n", tm.tm_hour, tm.tm_min, tm.tm_sec, ansi);
    fclose(f);
}

/* A line in the chat window (AddToChatWindow, or a server line from the console). */
static void add_chat_line(const char *ansi)
{
    out("[Chat] %s", u8(ansi));
    chatlog_append(ansi);
}

/* Runs a chat send routine of samp.dll: does nothing when it starts with `ret 4` (C2 04). */
static void run_send(uint32_t func, const char *ansi)
{
    const unsigned char *code = P(SAMP_BASE + func);
    if (code[0] == 0xC2 && code[1] == 0x04) {
        out("[Senden gesperrt] %s", u8(ansi));
        return;
    }
    out("-> Server: %s", u8(ansi));
    /* one-shot replies the tester prepared with `on` */
    for (struct rule **r = &rules; *r; r = &(*r)->next) {
        size_t n = strlen((*r)->text);
        int match = n && (*r)->text[n - 1] == '*' ? !strncmp((*r)->text, ansi, n - 1) : !strcmp((*r)->text, ansi);
        if (!match) continue;
        struct rule *hit = *r;
        *r = hit->next;
        struct work *w = calloc(1, sizeof *w);
        w->command = hit->command;
        free(hit->text);
        free(hit);
        queue_work(w);
        break;
    }
}

static void set_chat_open(int open)
{
    chat_open = open;
    wr32(misc + O_IN_CHAT_FLAG, open ? 1 : 0);
    out(open ? "[Chat-Eingabe] offen" : "[Chat-Eingabe] geschlossen");
}

static void show_input_if_dirty(void)
{
    pthread_mutex_lock(&g_state);
    if (input_dirty && chat_open) out("[Chat-Eingabe] »%s«", u8(input));
    input_dirty = 0;
    pthread_mutex_unlock(&g_state);
}

/* Enter in the chat input: SA-MP's own /q and /quit, else SendCommand or SendSay. */
static void chat_enter(void)
{
    char line[CHAT_MAX + 1];
    strcpy(line, input);
    input[0] = 0;
    input_dirty = 0;
    set_chat_open(0);
    if (!line[0]) return;
    strcpy(last_sent, line);
    if (!strcasecmp(line, "/q") || !strcasecmp(line, "/quit")) {
        out("[Spiel] %s: GTA:SA:MP wird beendet", line);
        quit_game(0);
    }
    run_send(line[0] == '/' ? F_SEND_COMMAND : F_SEND_SAY, line);
}

/* ---------------------------------------------------------------- dialogs */
static int dialog_open(void) { return rd32(dialog + D_OPEN) != 0; }

static int dialog_items(void)
{
    int style = (int)rd32(dialog + D_STYLE), n = 1;
    const char *t = P(dlg_text);
    if (style != 2 && style != 4 && style != 5) return 0;
    for (; *t; t++) if (*t == '\n' && t[1]) n++;
    return style == 5 ? n - 1 : n;
}

/* ShowDialog of samp.dll (thiscall on the dialog struct). The open flag is set by the one
 * `C7 46 28 01 00 00 00` store; when the binder has overwritten it the dialog stays invisible,
 * but caption and text are stored all the same. */
static void show_dialog(uint32_t id, uint32_t style, const char *caption, const char *text,
                        const char *b1, const char *b2, uint32_t serverside)
{
    static const unsigned char store[7] = { 0xC7, 0x46, 0x28, 0x01, 0x00, 0x00, 0x00 };
    int visible = !memcmp(P(SAMP_BASE + F_SHOW_DIALOG + SHOW_DIALOG_STORE), store, 7);
    size_t n = strlen(text);
    if (n > 4095) n = 4095;
    memcpy(P(dlg_text), text, n);
    ((char *)P(dlg_text))[n] = 0;
    snprintf(P(dialog + D_CAPTION), 65, "%s", caption);
    wr32(dialog + D_ID, id);
    wr32(dialog + D_STYLE, style);
    wr32(dialog + D_SERVERSIDE, serverside);
    ((unsigned char *)P(dlg_list))[LIST_INDEX] = 0;
    dlg_input[0] = 0;
    if (visible) wr32(dialog + D_OPEN, 1);
    out("[Dialog]%s #%u Stil %u \"%s\" [%s] [%s]", visible ? "" : " (unsichtbar: Offen-Flag-Befehl überschrieben)",
        id, style, u8(P(dialog + D_CAPTION)), u8(b1), u8(b2));
    char *copy = strdup(P(dlg_text)), *save = NULL;
    for (char *l = strtok_r(copy, "\n", &save); l; l = strtok_r(NULL, "\n", &save))
        out("[Dialog] | %s", u8(l));
    free(copy);
}

static void close_dialog(int button)
{
    if (!dialog_open()) { out("[Dialog] keiner offen"); return; }
    wr32(dialog + D_OPEN, 0);
    int style = (int)rd32(dialog + D_STYLE);
    out("[Dialog] #%u geschlossen: Knopf %d, Eintrag %d%s%s%s", rd32(dialog + D_ID), button,
        ((unsigned char *)P(dlg_list))[LIST_INDEX], style == 1 || style == 3 ? ", Eingabe \"" : "",
        style == 1 || style == 3 ? u8(dlg_input) : "", style == 1 || style == 3 ? "\"" : "");
}

/* ---------------------------------------------------------------- key events */
static int held_vk(int vk)
{
    switch (vk) {
    case 0x10: return held[0xA0] || held[0xA1];
    case 0x11: return held[0xA2] || held[0xA3];
    case 0x12: return held[0xA4] || held[0xA5];
    default: return held[vk & 0xFF];
    }
}

static int norm_vk(int vk) { return vk == 0x10 ? 0xA0 : vk == 0x11 ? 0xA2 : vk == 0x12 ? 0xA4 : vk; }
static int is_modifier(int vk) { return (vk >= 0xA0 && vk <= 0xA5) || (vk >= 0x10 && vk <= 0x12) || vk == 0x5B || vk == 0x5C; }

/* Sends the event to every hook socket, newest first; nonzero when one swallowed it. */
static int call_hooks(int wparam, int vk, int scan, int flags)
{
    DIR *d = opendir(dir_path);
    if (!d) return 0;
    struct hook { char path[PATH_MAX]; struct timespec t; } *hooks = NULL;
    int n = 0;
    struct dirent *e;
    while ((e = readdir(d))) {
        size_t len = strlen(e->d_name);
        if (strncmp(e->d_name, "hook-", 5) || len < 10 || strcmp(e->d_name + len - 5, ".sock")) continue;
        hooks = realloc(hooks, (size_t)(n + 1) * sizeof *hooks);
        snprintf(hooks[n].path, sizeof hooks[n].path, "%s/%s", dir_path, e->d_name);
        struct stat st;
        if (stat(hooks[n].path, &st)) continue;
        hooks[n].t = st.st_mtim;
        n++;
    }
    closedir(d);
    for (int i = 1; i < n; i++)          /* newest first */
        for (int j = i; j > 0 && (hooks[j].t.tv_sec > hooks[j - 1].t.tv_sec ||
             (hooks[j].t.tv_sec == hooks[j - 1].t.tv_sec && hooks[j].t.tv_nsec > hooks[j - 1].t.tv_nsec)); j--) {
            struct hook h = hooks[j]; hooks[j] = hooks[j - 1]; hooks[j - 1] = h;
        }
    int result = 0;
    for (int i = 0; i < n && !result; i++) {
        int fd = socket(AF_UNIX, SOCK_STREAM | SOCK_CLOEXEC, 0);
        struct sockaddr_un a = { .sun_family = AF_UNIX };
        snprintf(a.sun_path, sizeof a.sun_path, "%s", hooks[i].path);
        if (connect(fd, (struct sockaddr *)&a, sizeof a)) {
            if (errno == ECONNREFUSED) unlink(hooks[i].path);      /* stale hook */
            close(fd);
            continue;
        }
        struct timeval tv = { 2, 0 };    /* like Windows' LowLevelHooksTimeout: a slow hook is passed by */
        setsockopt(fd, SOL_SOCKET, SO_RCVTIMEO, &tv, sizeof tv);
        char req[64], rep[32];
        int len = snprintf(req, sizeof req, "KEY %d %d %d %d\n", wparam, vk, scan, flags);
        if (write(fd, req, (size_t)len) == len) {
            size_t got = 0;
            ssize_t r;
            while (got < sizeof rep - 1 && (r = read(fd, rep + got, 1)) == 1 && rep[got] != '\n') got++;
            rep[got] = 0;
            if (got && strtol(rep, NULL, 10) != 0) result = 1;
        }
        close(fd);
    }
    free(hooks);
    return result;
}

/* A key that reached the game (called with g_state held). */
static void game_key(int vk, int scan, int up, int injected)
{
    char name[32], mods[40] = "";
    if (up || is_modifier(vk)) return;
    if (vk == VK_PACKET) { char *e = put_utf8(name, (uint32_t)scan); *e = 0; }
    else vk_name(vk, name, sizeof name);
    if (held_vk(0x11)) strcat(mods, "Strg+");
    if (held_vk(0x12)) strcat(mods, "Alt+");
    if (held_vk(0x10)) strcat(mods, "Shift+");
    const char *inj = injected ? " (injiziert)" : "";
    if (!focus) { out("[Taste] %s%s%s (Spiel nicht im Vordergrund)", mods, name, inj); return; }

    int shift = held_vk(0x10), ctrl = held_vk(0x11), alt = held_vk(0x12);
    unsigned ch = vk == VK_PACKET ? (unsigned)scan : ctrl && !alt ? 0 : de_char_for_vk(vk, shift, ctrl && alt);

    if (dialog_open()) {
        int style = (int)rd32(dialog + D_STYLE);
        unsigned char *idx = (unsigned char *)P(dlg_list) + LIST_INDEX;
        out("[Taste] %s%s%s (Dialog)", mods, name, inj);
        if (vk == 0x0D) close_dialog(1);
        else if (vk == 0x1B) close_dialog(0);
        else if (vk == 0x26 && *idx > 0) (*idx)--;
        else if (vk == 0x28 && *idx + 1 < dialog_items()) (*idx)++;
        else if ((style == 1 || style == 3) && vk == 0x08 && dlg_input[0]) dlg_input[strlen(dlg_input) - 1] = 0;
        else if ((style == 1 || style == 3) && ch >= 0x20 && strlen(dlg_input) < CHAT_MAX) {
            size_t n = strlen(dlg_input);
            dlg_input[n] = (char)to_1252(ch); dlg_input[n + 1] = 0;
        }
        return;
    }
    if (chat_open) {
        size_t n = strlen(input);
        if (vk == 0x0D) chat_enter();
        else if (vk == 0x1B) { input[0] = 0; input_dirty = 0; set_chat_open(0); }
        else if (vk == 0x08) { if (n) { input[n - 1] = 0; input_dirty = 1; } }
        else if (vk == 0x26) { strcpy(input, last_sent); input_dirty = 1; }
        else if (ch >= 0x20 && n < CHAT_MAX) { input[n] = (char)to_1252(ch); input[n + 1] = 0; input_dirty = 1; }
        return;
    }
    out("[Taste] %s%s%s", mods, name, inj);
    if ((vk == 'T' || vk == 0x75) && !ctrl && !alt) set_chat_open(1);
}

/* One key event: first the binder's hooks, then (unless swallowed) the game. */
static void key_event(int vk, int scan, int up, int injected)
{
    vk &= 0xFF;
    if (!scan && vk != VK_PACKET) scan = scan_of[vk];
    pthread_mutex_lock(&g_input);
    if (is_mouse(vk)) {        /* mouse buttons: no keyboard hook, only the key state */
        pthread_mutex_lock(&g_state);
        held[vk] = !up;
        pthread_mutex_unlock(&g_state);
        pthread_mutex_unlock(&g_input);
        return;
    }
    pthread_mutex_lock(&g_state);
    int nv = norm_vk(vk);
    int alt = (held_vk(0x12) && !(up && (nv == 0xA4 || nv == 0xA5))) || (!up && (nv == 0xA4 || nv == 0xA5));
    int ctrl = held_vk(0x11) || (!up && (nv == 0xA2 || nv == 0xA3));
    pthread_mutex_unlock(&g_state);
    int sys = alt && !ctrl;
    int wparam = up ? (sys ? 0x105 : 0x101) : (sys ? 0x104 : 0x100);
    int flags = (up ? 0x80 : 0) | (injected ? 0x10 : 0) | (alt ? 0x20 : 0) | (is_extended(vk) ? 0x01 : 0);
    int swallowed = call_hooks(wparam, vk, scan, flags);
    pthread_mutex_lock(&g_state);
    if (swallowed) {
        if (!up) {
            char name[32];
            if (vk == VK_PACKET) { char *e = put_utf8(name, (uint32_t)scan); *e = 0; } else vk_name(vk, name, sizeof name);
            out("[Taste] %s%s vom Hook abgefangen", name, injected ? " (injiziert)" : "");
        }
    } else {
        if (vk != VK_PACKET) held[nv] = !up;
        game_key(nv, scan, up, injected);
    }
    pthread_mutex_unlock(&g_state);
    pthread_mutex_unlock(&g_input);
}

static void msleep(int ms) { struct timespec t = { ms / 1000, (ms % 1000) * 1000000L }; nanosleep(&t, NULL); }

/* Presses vk with the modifiers in mods (1 Shift, 2 Ctrl, 4 Alt, 8 Win; Ctrl+Alt = AltGr),
 * holding it hold_ms. */
static void press(int vk, int mods, int hold_ms)
{
    int seq[4], n = 0;
    if ((mods & 6) == 6) { seq[n++] = 0xA2; seq[n++] = 0xA5; }
    else { if (mods & 2) seq[n++] = 0xA2; if (mods & 4) seq[n++] = 0xA4; }
    if (mods & 1) seq[n++] = 0xA0;
    if (mods & 8) seq[n++] = 0x5B;
    for (int i = 0; i < n; i++) key_event(seq[i], 0, 0, 0);
    key_event(vk, 0, 0, 0);
    if (hold_ms) msleep(hold_ms);
    key_event(vk, 0, 1, 0);
    for (int i = n - 1; i >= 0; i--) key_event(seq[i], 0, 1, 0);
}

/* Types UTF-8 text as key presses through the German layout (VK_PACKET for other characters). */
static void type_text(const char *s)
{
    while (*s) {
        uint32_t c = next_utf8(&s);
        int mods;
        int vk = c < 0x10000 ? de_vk_for_char(c, &mods) : -1;
        if (vk >= 0) press(vk, mods, 0);
        else if (c < 0x10000) { key_event(VK_PACKET, (int)c, 0, 0); key_event(VK_PACKET, (int)c, 1, 0); }
    }
}

/* ---------------------------------------------------------------- game structures */
static uint32_t ped_at(int slot) { return ped_items + (uint32_t)slot * PED_SIZE; }

static int ped_new(int skin)
{
    unsigned char *flags = P(ped_flags);
    for (int i = 0; i < PED_SLOTS; i++) {
        if (!(flags[i] & 0x80)) continue;
        flags[i] = 0;
        uint32_t p = ped_at(i);
        memset(P(p), 0, PED_SIZE);
        wr16(p + PED_SKIN, (uint16_t)skin);
        wr32(p + PED_STATE, 1);
        wrf(p + PED_HEALTH, 100.0f);
        return i;
    }
    return -1;
}

static void ped_free(int slot)
{
    ((unsigned char *)P(ped_flags))[slot] = 0x80;
    memset(P(ped_at(slot)), 0, PED_SIZE);
}

static int ped_slot_of(uint32_t ped)
{
    if (ped < ped_items || ped >= ped_items + PED_SLOTS * PED_SIZE || (ped - ped_items) % PED_SIZE) return -1;
    return (int)((ped - ped_items) / PED_SIZE);
}

static uint32_t player_ped(int id)
{
    uint32_t slot = players[id];
    if (!slot) return 0;
    uint32_t data = rd32(slot + REMOTE_DATA_OFF);
    uint32_t actor = data ? rd32(data + REMOTE_DATA_ACTOR) : 0;
    return actor ? rd32(actor + ACTOR_PED) : 0;
}

static void player_remove(int id)
{
    uint32_t slot = players[id];
    if (!slot) return;
    uint32_t ped = player_ped(id), data = rd32(slot + REMOTE_DATA_OFF);
    uint32_t actor = data ? rd32(data + REMOTE_DATA_ACTOR) : 0;
    int ps = ped_slot_of(ped);
    if (ps >= 0) ped_free(ps);
    if (rd32(slot + REMOTE_NAMELEN_OFF) > 15) arena_free(rd32(slot + REMOTE_NAME_OFF));
    if (actor) arena_free(actor);
    if (data) arena_free(data);
    arena_free(slot);
    players[id] = 0;
    wr32(playerpool + REMOTE_OFF + (uint32_t)id * 4, 0);
}

/* Remote player slot like SA-MP's: name as a std::string (inline up to 15 chars, else a pointer),
 * data -> actor -> GTA ped. skin < 0: not streamed in (no ped). */
static int player_add(int id, const char *ansi_name, int skin)
{
    player_remove(id);
    uint32_t slot = arena_alloc(0x40);
    size_t len = strlen(ansi_name);
    wr32(slot + REMOTE_NAMELEN_OFF, (uint32_t)len);
    if (len <= 15) memcpy(P(slot + REMOTE_NAME_OFF), ansi_name, len + 1);
    else {
        uint32_t s = arena_alloc((uint32_t)len + 1);
        memcpy(P(s), ansi_name, len + 1);
        wr32(slot + REMOTE_NAME_OFF, s);
    }
    int ps = -1;
    if (skin >= 0) {
        ps = ped_new(skin);
        if (ps < 0) { out("[Fehler] Ped-Pool voll"); }
        else {
            uint32_t data = arena_alloc(0x40), actor = arena_alloc(0x300);
            wr32(slot + REMOTE_DATA_OFF, data);
            wr32(data + REMOTE_DATA_ACTOR, actor);
            wr32(actor + ACTOR_PED, ped_at(ps));
        }
    }
    players[id] = slot;
    wr32(playerpool + REMOTE_OFF + (uint32_t)id * 4, slot);
    return ps;
}

static void set_name(const char *ansi)
{
    memset(P(SAMP_BASE + O_USERNAME), 0, 25);
    snprintf(P(SAMP_BASE + O_USERNAME), 25, "%s", ansi);
}

/* The samp.dll image: PE header with R1's entry point and code bytes at the function offsets. */
static void write_samp_dll(const char *path)
{
    unsigned char *img = calloc(1, SAMP_SIZE);
    img[0] = 'M'; img[1] = 'Z';
    uint32_t pe = 0x100;
    memcpy(img + 0x3C, &pe, 4);
    memcpy(img + pe, "PE\0\0", 4);
    uint16_t machine = 0x14C, sections = 1, optsize = 0xE0, chars = 0x2102, magic = 0x10B;
    memcpy(img + pe + 4, &machine, 2);
    memcpy(img + pe + 6, &sections, 2);
    memcpy(img + pe + 0x14, &optsize, 2);
    memcpy(img + pe + 0x16, &chars, 2);
    memcpy(img + pe + 0x18, &magic, 2);
    uint32_t entry = 0x31DF13, imagebase = SAMP_BASE, imagesize = SAMP_SIZE, align = 0x1000, hdrsize = 0x1000;
    memcpy(img + pe + 0x28, &entry, 4);
    memcpy(img + pe + 0x34, &imagebase, 4);
    memcpy(img + pe + 0x38, &align, 4);
    memcpy(img + pe + 0x3C, &align, 4);
    memcpy(img + pe + 0x50, &imagesize, 4);
    memcpy(img + pe + 0x54, &hdrsize, 4);
    memcpy(img + pe + 0xF8, ".text\0\0\0", 8);
    memset(img + 0x1000, 0xCC, 0xA0000);   /* code area: int3 filler */
    /* push ebp; mov ebp,esp; sub esp,10h ... leave; ret 4 (stdcall, one argument) */
    static const unsigned char send[] = { 0x55, 0x8B, 0xEC, 0x83, 0xEC, 0x10, 0x56, 0x8B, 0x75, 0x08, 0x5E, 0xC9, 0xC2, 0x04, 0x00 };
    static const unsigned char cdecl_fn[] = { 0x55, 0x8B, 0xEC, 0x56, 0x8B, 0x75, 0x08, 0x5E, 0x5D, 0xC3 };
    static const unsigned char this_fn[] = { 0x55, 0x8B, 0xEC, 0x56, 0x8B, 0xF1, 0x5E, 0x5D, 0xC2, 0x08, 0x00 };
    static const unsigned char dlg_head[] = { 0x55, 0x8B, 0xEC, 0x83, 0xEC, 0x0C, 0x53, 0x56, 0x57, 0x8B, 0xF1 };
    static const unsigned char dlg_store[] = { 0xC7, 0x46, 0x28, 0x01, 0x00, 0x00, 0x00 };
    static const unsigned char dlg_tail[] = { 0x5F, 0x5E, 0x5B, 0xC9, 0xC2, 0x1C, 0x00 };
    static const unsigned char fps_site[] = { 0x8B, 0x0D, 0x3C, 0x51 };
    memcpy(img + F_SEND_SAY, send, sizeof send);
    memcpy(img + F_SEND_COMMAND, send, sizeof send);
    memcpy(img + F_ADD_TO_CHAT, cdecl_fn, sizeof cdecl_fn);
    memcpy(img + F_UPDATE_SCOREBOARD, this_fn, sizeof this_fn);
    memcpy(img + F_SET_CHECKPOINT, this_fn, sizeof this_fn);
    memcpy(img + F_SHOW_DIALOG, dlg_head, sizeof dlg_head);
    memset(img + F_SHOW_DIALOG + sizeof dlg_head, 0x90, SHOW_DIALOG_STORE - sizeof dlg_head);
    memcpy(img + F_SHOW_DIALOG + SHOW_DIALOG_STORE, dlg_store, sizeof dlg_store);
    memcpy(img + F_SHOW_DIALOG + SHOW_DIALOG_STORE + sizeof dlg_store, dlg_tail, sizeof dlg_tail);
    memcpy(img + FPS_PATCH_SITE, fps_site, sizeof fps_site);

    char tmp[PATH_MAX + 16];
    snprintf(tmp, sizeof tmp, "%s.%d", path, (int)getpid());
    FILE *f = fopen(tmp, "wb");
    if (!f || fwrite(img, 1, SAMP_SIZE, f) != SAMP_SIZE || fclose(f)) {
        fprintf(stderr, "gta_sa: %s: %s\n", tmp, strerror(errno));
        exit(1);
    }
    rename(tmp, path);     /* a new inode: a running old game keeps its own mapping */
    free(img);
}

static void map_fixed(uint32_t addr, uint32_t size, int prot, int flags, int fd, const char *what)
{
    void *p = mmap(P(addr), size, prot, flags | MAP_FIXED_NOREPLACE, fd, 0);
    if (p != P(addr)) {
        fprintf(stderr, "gta_sa: %s bei 0x%08X nicht abbildbar: %s\n", what, addr, p == MAP_FAILED ? strerror(errno) : "Adresse belegt");
        exit(1);
    }
    regions[nregions].start = addr;
    regions[nregions].end = addr + size;
    nregions++;
}

static void setup_memory(void)
{
    char path[PATH_MAX];
    snprintf(path, sizeof path, "%s/game", dir_path);
    mkdir(path, 0755);
    snprintf(path, sizeof path, "%s/game/samp.dll", dir_path);
    write_samp_dll(path);
    int fd = open(path, O_RDONLY | O_CLOEXEC);
    if (fd < 0) { fprintf(stderr, "gta_sa: %s: %s\n", path, strerror(errno)); exit(1); }
    map_fixed(SAMP_BASE, SAMP_SIZE, PROT_READ | PROT_WRITE | PROT_EXEC, MAP_PRIVATE, fd, "samp.dll");
    close(fd);
    map_fixed(GTA_START, GTA_END - GTA_START, PROT_READ | PROT_WRITE, MAP_PRIVATE | MAP_ANONYMOUS, -1, "gta_sa.exe");
    map_fixed(ARENA, ARENA_SIZE, PROT_READ | PROT_WRITE, MAP_PRIVATE | MAP_ANONYMOUS, -1, "Heap");
    blocks = calloc(1, sizeof *blocks);
    blocks->addr = ARENA + 0x10000;      /* no struct at the arena's very start */
    blocks->size = ARENA_SIZE - 0x10000;

    chatinfo = arena_alloc(0x100);
    misc = arena_alloc(0x100);
    dialog = arena_alloc(0x100);
    dlg_list = arena_alloc(0x500);
    dlg_text = arena_alloc(4096);
    wr32(dialog + D_LIST, dlg_list);
    wr32(dialog + D_TEXT, dlg_text);
    netinfo = arena_alloc(0x400);
    pools = arena_alloc(0x80);      /* GangZoneReader probes pools+0..64 */
    playerpool = arena_alloc(0x2000);
    zonepool = arena_alloc(1024 * 8);
    wr32(netinfo + POOLS_OFF, pools);
    wr32(pools + PLAYER_POOL_OFF, playerpool);
    wr32(pools + GANGZONE_POOL_OFF, zonepool);
    wr32(SAMP_BASE + O_CHAT_INFO_PTR, chatinfo);
    wr32(SAMP_BASE + O_IN_CHAT_PTR, misc);
    wr32(SAMP_BASE + O_DIALOG_PTR, dialog);
    wr32(SAMP_BASE + O_INFO_PTR, netinfo);
    set_name("Max_Mustermann");
    wr16(playerpool + LOCAL_ID_OFF, 0);
    wr32(playerpool + LOCAL_PING_OFF, 30);
    wr32(playerpool + LOCAL_SCORE_OFF, 1);

    pedpool_head = arena_alloc(16);
    ped_items = arena_alloc(PED_SLOTS * PED_SIZE);
    ped_flags = arena_alloc(PED_SLOTS);
    memset(P(ped_flags), 0x80, PED_SLOTS);
    wr32(pedpool_head, ped_items);
    wr32(pedpool_head + 4, ped_flags);
    wr32(pedpool_head + 8, PED_SLOTS);
    wr32(G_PED_POOL, pedpool_head);
    local_ped = ped_at(ped_new(0));
    wr32(G_PED_PTR, local_ped);

    vehicle = arena_alloc(0x600);
    wr32(G_MONEY, 5000);
    wrf(G_POSITION, 2495.0f);          /* Grove Street, Ganton */
    wrf(G_POSITION + 4, -1687.0f);
    wrf(G_POSITION + 8, 13.5f);
}

/* LoadLibraryW in the game: maps the file (UTF-16 path at param) at a low address so that
 * /proc/<pid>/maps lists it; the base, or 0 when the file is missing. */
static uint32_t load_library(uint32_t param)
{
    char path[PATH_MAX], *p = path;
    for (uint32_t a = param; valid(a, 2) && rd16(a) && p < path + sizeof path - 5; a += 2) {
        uint32_t c = rd16(a);
        if (c >= 0xD800 && c < 0xDC00 && valid(a + 2, 2)) { c = 0x10000 + ((c - 0xD800) << 10) + (rd16(a + 2) - 0xDC00u); a += 2; }
        p = put_utf8(p, c == '\\' ? '/' : c);
    }
    *p = 0;
    char real[PATH_MAX];
    if (!realpath(path, real)) { out("[LoadLibraryW] %s: nicht gefunden", path); return 0; }
    struct stat st;
    static struct { char path[PATH_MAX]; uint32_t base; } libs[16];
    static int nlibs;
    for (int i = 0; i < nlibs; i++)
        if (!strcmp(libs[i].path, real)) { out("[LoadLibraryW] %s schon geladen (0x%08X)", real, libs[i].base); return libs[i].base; }
    int fd = open(real, O_RDONLY | O_CLOEXEC);
    if (fd < 0 || fstat(fd, &st) || nlibs == 16) { if (fd >= 0) close(fd); out("[LoadLibraryW] %s: nicht ladbar", real); return 0; }
    uint32_t size = st.st_size ? (uint32_t)((st.st_size + 0xFFFF) & ~0xFFFF) : 0x10000;
    void *m = mmap(P(lib_next), size, PROT_READ, MAP_PRIVATE | MAP_FIXED_NOREPLACE, fd, 0);
    close(fd);
    if (m != P(lib_next)) { out("[LoadLibraryW] %s: nicht abbildbar", real); return 0; }
    uint32_t base = lib_next;
    lib_next += size;
    regions[nregions].start = base; regions[nregions].end = base + size; nregions++;
    snprintf(libs[nlibs].path, sizeof libs[nlibs].path, "%s", real);
    libs[nlibs++].base = base;
    out("[LoadLibraryW] %s -> 0x%08X", real, base);
    return base;
}

/* ---------------------------------------------------------------- remote threads */
/* Decodes the binder's call stub (push args last to first; [mov ecx,this]; mov eax,func;
 * call eax; [add esp,4n]; ret 4) and runs the SA-MP function. Returns 0 and the exit code,
 * or -1 when the code cannot be run. Called with g_state held. */
static int run_thread(uint32_t start, uint32_t param, uint32_t *exit_code)
{
    *exit_code = 0;
    if (start == LOADLIBRARYW) { *exit_code = load_library(param); return 0; }
    uint32_t push[16], a = start, func, ecx = 0;
    int n = 0, has_ecx = 0;
    if (!valid(start, 1)) return -1;
    const unsigned char *c = P(start);
    while (valid(a, 5) && c[a - start] == 0x68 && n < 16) { push[n++] = rd32(a + 1); a += 5; }
    if (valid(a, 5) && c[a - start] == 0xB9) { ecx = rd32(a + 1); has_ecx = 1; a += 5; }
    if (!valid(a, 7) || c[a - start] != 0xB8 || c[a - start + 5] != 0xFF || c[a - start + 6] != 0xD0) return -1;
    func = rd32(a + 1);
    a += 7;
    if (valid(a, 3) && c[a - start] == 0x83 && c[a - start + 1] == 0xC4) a += 3;
    if (!valid(a, 3) || c[a - start] != 0xC2 || c[a - start + 1] != 0x04) return -1;
    uint32_t arg[16];
    for (int i = 0; i < n; i++) arg[i] = push[n - 1 - i];   /* call order */
    static char text[4200], caption[4200], button1[200], button2[200];
    switch (func - SAMP_BASE) {
    case F_ADD_TO_CHAT:
        if (n < 2) return -1;
        read_str(arg[1], text, sizeof text);
        add_chat_line(text);
        return 0;
    case F_SEND_SAY:
    case F_SEND_COMMAND:
        if (n < 1) return -1;
        read_str(arg[0], text, 4096);
        run_send(func - SAMP_BASE, text);
        return 0;
    case F_SHOW_DIALOG:
        if (n < 7 || !has_ecx || ecx != dialog) return -1;
        read_str(arg[2], caption, 65);
        read_str(arg[3], text, 4096);
        read_str(arg[4], button1, sizeof button1);
        read_str(arg[5], button2, sizeof button2);
        show_dialog(arg[0], arg[1], caption, text, button1, button2, arg[6]);
        return 0;
    case F_SET_CHECKPOINT:
        if (n < 2 || !has_ecx || !valid(arg[0], 12) || !valid(arg[1], 12)) return -1;
        out("[Checkpoint] gesetzt bei %.2f %.2f %.2f, Ausdehnung %.2f %.2f %.2f (this 0x%08X)",
            rdf(arg[0]), rdf(arg[0] + 4), rdf(arg[0] + 8), rdf(arg[1]), rdf(arg[1] + 4), rdf(arg[1] + 8), ecx);
        return 0;
    case F_UPDATE_SCOREBOARD:
        if (!has_ecx) return -1;
        out("[Scoreboard] aktualisiert (this 0x%08X)", ecx);
        return 0;
    }
    out("[Thread] unbekannte Funktion 0x%08X", func);
    return -1;
}

/* ---------------------------------------------------------------- game.sock */
static void answer(char *req, char *rep, size_t cap)
{
    char *save = NULL, *cmd = strtok_r(req, " ", &save), *a1 = strtok_r(NULL, " ", &save),
         *a2 = strtok_r(NULL, " ", &save), *a3 = strtok_r(NULL, " ", &save);
    snprintf(rep, cap, "0");
    if (!cmd) return;
    if (!strcmp(cmd, "ALLOC") && a1) {
        pthread_mutex_lock(&g_state);
        snprintf(rep, cap, "%X", arena_alloc((uint32_t)strtoul(a1, NULL, 10)));
        pthread_mutex_unlock(&g_state);
    } else if (!strcmp(cmd, "FREE") && a1) {
        pthread_mutex_lock(&g_state);
        arena_free((uint32_t)strtoul(a1, NULL, 16));
        pthread_mutex_unlock(&g_state);
        snprintf(rep, cap, "1");
    } else if (!strcmp(cmd, "THREAD") && a1 && a2) {
        uint32_t code;
        pthread_mutex_lock(&g_state);
        int r = run_thread((uint32_t)strtoul(a1, NULL, 16), (uint32_t)strtoul(a2, NULL, 16), &code);
        pthread_mutex_unlock(&g_state);
        if (r) snprintf(rep, cap, "-"); else snprintf(rep, cap, "%u", code);
    } else if (!strcmp(cmd, "FOCUS")) {
        pthread_mutex_lock(&g_state);
        snprintf(rep, cap, "%d", focus ? (int)getpid() : 0);
        pthread_mutex_unlock(&g_state);
    } else if (!strcmp(cmd, "KEYSTATE") && a1) {
        pthread_mutex_lock(&g_state);
        snprintf(rep, cap, "%d", held_vk(atoi(a1) & 0xFF) ? 1 : 0);
        pthread_mutex_unlock(&g_state);
    } else if (!strcmp(cmd, "INPUT") && a1 && a2 && a3) {
        struct work *w = calloc(1, sizeof *w);
        int flags = atoi(a3);
        w->vk = (flags & 4) ? VK_PACKET : atoi(a1);
        w->scan = atoi(a2);
        w->flags = flags;
        queue_work(w);
        snprintf(rep, cap, "1");
    }
}

static void *conn_thread(void *arg)
{
    int fd = (int)(intptr_t)arg;
    char buf[512];
    size_t got = 0;
    for (;;) {
        ssize_t r = read(fd, buf + got, sizeof buf - 1 - got);
        if (r <= 0) break;
        got += (size_t)r;
        char *nl;
        while ((nl = memchr(buf, '\n', got))) {
            *nl = 0;
            char rep[64];
            answer(buf, rep, sizeof rep);
            size_t len = strlen(rep);
            rep[len++] = '\n';
            if (write(fd, rep, len) < 0) break;
            got -= (size_t)(nl + 1 - buf);
            memmove(buf, nl + 1, got);
        }
        if (got == sizeof buf - 1) got = 0;
    }
    close(fd);
    return NULL;
}

static void *accept_thread(void *unused)
{
    (void)unused;
    for (;;) {
        int fd = accept4(listen_fd, NULL, NULL, SOCK_CLOEXEC);
        if (fd < 0) { if (errno == EINTR || errno == ECONNABORTED) continue; return NULL; }
        pthread_t t;
        pthread_create(&t, NULL, conn_thread, (void *)(intptr_t)fd);
        pthread_detach(t);
    }
}

/* The game's main loop: injected keys (INPUT) and commands of `on` rules, in order. */
static void *game_loop(void *unused)
{
    (void)unused;
    for (;;) {
        pthread_mutex_lock(&g_work);
        /* the chat input line is shown once typing pauses for 150 ms */
        while (!work_head) {
            struct timespec t;
            clock_gettime(CLOCK_REALTIME, &t);
            t.tv_nsec += 150000000L;
            if (t.tv_nsec >= 1000000000L) { t.tv_sec++; t.tv_nsec -= 1000000000L; }
            if (pthread_cond_timedwait(&work_cond, &g_work, &t) == ETIMEDOUT && !work_head) {
                pthread_mutex_unlock(&g_work);
                show_input_if_dirty();
                pthread_mutex_lock(&g_work);
            }
        }
        struct work *w = work_head;
        work_head = w->next;
        if (!work_head) work_tail = NULL;
        pthread_mutex_unlock(&g_work);
        /* like SendInput on Windows: the hooks always see the key, the game only with the focus */
        if (w->command) { exec_command(w->command); free(w->command); }
        else key_event(w->vk, w->scan, w->flags & 2, 1);
        free(w);
    }
    return NULL;
}

/* ---------------------------------------------------------------- console */
static void unescape(char *s)   /* \n and \t in console text */
{
    char *d = s;
    for (; *s; s++) {
        if (*s == '\\' && s[1] == 'n') { *d++ = '\n'; s++; }
        else if (*s == '\\' && s[1] == 't') { *d++ = '\t'; s++; }
        else *d++ = *s;
    }
    *d = 0;
}

static int on_off(const char *s)
{
    return s && (!strcasecmp(s, "on") || !strcasecmp(s, "an") || !strcmp(s, "1") || !strcasecmp(s, "ja") || !strcasecmp(s, "yes"));
}

/* Key spec with modifiers: ctrl+alt+F4, shift+a, altgr+q or AutoHotkey-style ^!F4 (+ Shift, # Win). */
static int parse_spec(const char *spec, int *mods)
{
    int m = 0, lm;
    const char *s = spec;
    for (;;) {
        const char *plus = strchr(s, '+');
        if (plus && plus != s && plus[1]) {
            size_t n = (size_t)(plus - s);
            if ((n == 4 && !strncasecmp(s, "ctrl", 4)) || (n == 4 && !strncasecmp(s, "strg", 4))) { m |= 2; s = plus + 1; continue; }
            if (n == 3 && !strncasecmp(s, "alt", 3)) { m |= 4; s = plus + 1; continue; }
            if (n == 5 && !strncasecmp(s, "shift", 5)) { m |= 1; s = plus + 1; continue; }
            if (n == 5 && !strncasecmp(s, "altgr", 5)) { m |= 6; s = plus + 1; continue; }
            if (n == 3 && !strncasecmp(s, "win", 3)) { m |= 8; s = plus + 1; continue; }
        }
        if (s[1] && strchr("^!+#", s[0])) {
            m |= s[0] == '^' ? 2 : s[0] == '!' ? 4 : s[0] == '+' ? 1 : 8;
            s++;
            continue;
        }
        break;
    }
    int vk = parse_key(s, &lm);
    *mods = m | lm;
    return vk;
}

static void print_help(void)
{
    out("Befehle (eine Zeile je Befehl):\n"
        "  Spieler:  say <text> | type <text> | key <taste>... | hold <taste> | release <taste> | focus on|off\n"
        "  Server:   chat <text> | dialog [id=<n>] <stil> <titel>|<text>[|<knopf1>[|<knopf2>]] | on <gesendet> => <befehl>\n"
        "  Dialog:   pick <n> | close [<knopf>]\n"
        "  Werte:    name | id | ping | score | money | health | armor | skin | weapon | interior | menu on|off\n"
        "            pos <x> <y> <z> | gametext <1-4> [<text>] | veh <modell>|off|health|engine|lights|lock|driver|speed|type\n"
        "  Welt:     player add <id> <name> [<skin>] | player del <id> | ped add [<skin>] | ped <nr>|p<id> feld=wert...\n"
        "            ped del <nr> | zone add <x1> <y1> <x2> <y2> [<farbe> [<farbe2>]] | zone del <id>\n"
        "  Sonst:    status | help | quit");
}

static void print_status(void)
{
    pthread_mutex_lock(&g_state);
    const unsigned char *say = P(SAMP_BASE + F_SEND_SAY), *cmd = P(SAMP_BASE + F_SEND_COMMAND);
    static const unsigned char store[7] = { 0xC7, 0x46, 0x28, 0x01, 0x00, 0x00, 0x00 };
    uint32_t v = rd32(G_VEHICLE_PTR);
    int np = 0, nz = 0, nped = 0;
    for (int i = 0; i < MAX_PLAYERS; i++) np += players[i] != 0;
    for (int i = 0; i < 1024; i++) nz += rd32(zonepool + 4096 + (uint32_t)i * 4) != 0;
    for (int i = 0; i < PED_SLOTS; i++) nped += !(((unsigned char *)P(ped_flags))[i] & 0x80);
    out("[Status] PID %d, Fokus %s, Chat %s »%s«, Dialog %s \"%s\" (Eintrag %d)", (int)getpid(), focus ? "an" : "aus",
        chat_open ? "offen" : "zu", u8(input), dialog_open() ? "offen" : "zu", u8(P(dialog + D_CAPTION)),
        ((unsigned char *)P(dlg_list))[LIST_INDEX]);
    out("[Status] %s (ID %d, Ping %d, Score %d), Geld %d, Leben %.0f, Rüstung %.0f, Skin %u, Interior %d, Menü %d",
        u8(P(SAMP_BASE + O_USERNAME)), (int16_t)rd16(playerpool + LOCAL_ID_OFF), (int)rd32(playerpool + LOCAL_PING_OFF),
        (int)rd32(playerpool + LOCAL_SCORE_OFF), (int)rd32(G_MONEY), rdf(local_ped + PED_HEALTH), rdf(local_ped + PED_ARMOR),
        rd16(local_ped + PED_SKIN), (int)rd32(G_INTERIOR), *(unsigned char *)P(G_MENU));
    out("[Status] Position %.2f %.2f %.2f, Fahrzeug %s", rdf(G_POSITION), rdf(G_POSITION + 4), rdf(G_POSITION + 8),
        v ? "ja" : "nein");
    if (v) out("[Status] Fahrzeug Modell %d, Zustand %.0f, Fahrer %s, Motor 0x%02X, Licht %d, Schloss %d, Tempo %.0f km/h, Typ %d",
               (int16_t)rd16(v + V_MODEL), rdf(v + V_HEALTH), rd32(v + V_DRIVER) == local_ped ? "ja" : "nein",
               *(unsigned char *)P(v + V_ENGINE), (int)rd32(v + V_LIGHTS), (int)rd32(v + V_LOCKED), rdf(v + V_SPEED) * 143.0f,
               *(unsigned char *)P(v + V_TYPE));
    out("[Status] Spieler %d, Peds %d, Gangzonen %d, Checkpoint aktiv %u", np, nped, nz, rd32(misc + CP_ACTIVE_OFF));
    out("[Status] SendSay %s, SendCommand %s, Dialog-Offen-Flag %s, FPS-Stelle %02X %02X %02X %02X",
        say[0] == 0xC2 && say[1] == 4 ? "gesperrt (ret 4)" : "normal", cmd[0] == 0xC2 && cmd[1] == 4 ? "gesperrt (ret 4)" : "normal",
        memcmp(P(SAMP_BASE + F_SHOW_DIALOG + SHOW_DIALOG_STORE), store, 7) ? "überschrieben" : "normal",
        ((unsigned char *)P(SAMP_BASE + FPS_PATCH_SITE))[0], ((unsigned char *)P(SAMP_BASE + FPS_PATCH_SITE))[1],
        ((unsigned char *)P(SAMP_BASE + FPS_PATCH_SITE))[2], ((unsigned char *)P(SAMP_BASE + FPS_PATCH_SITE))[3]);
    for (int i = 0; i < MAX_PLAYERS; i++) {
        if (!players[i]) continue;
        uint32_t slot = players[i], len = rd32(slot + REMOTE_NAMELEN_OFF), ped = player_ped(i);
        out("[Status]   Spieler %d %s, Ped %d", i, u8(len <= 15 ? P(slot + REMOTE_NAME_OFF) : P(rd32(slot + REMOTE_NAME_OFF))),
            ped_slot_of(ped));
    }
    for (int i = 0; i < PED_SLOTS; i++) {
        if (((unsigned char *)P(ped_flags))[i] & 0x80) continue;
        uint32_t p = ped_at(i);
        out("[Status]   Ped %d 0x%08X%s Skin %u Zustand %d Leben %.0f Waffe %d Schaden von 0x%08X", i, p,
            p == local_ped ? " (eigener)" : "", rd16(p + PED_SKIN), (int)rd32(p + PED_STATE), rdf(p + PED_HEALTH),
            (int)rd32(p + PED_WEAPON), rd32(p + PED_DAMAGER));
    }
    pthread_mutex_unlock(&g_state);
}

/* ped reference: <slot> or p<player id>; -1 when none */
static int ped_ref(const char *s)
{
    if (!s) return -1;
    if (s[0] == 'p' || s[0] == 'P') {
        int id = atoi(s + 1);
        return id >= 0 && id < MAX_PLAYERS ? ped_slot_of(player_ped(id)) : -1;
    }
    if (s[0] == '#') s++;
    if (!isdigit((unsigned char)s[0])) return -1;
    int slot = atoi(s);
    return slot < PED_SLOTS && !(((unsigned char *)P(ped_flags))[slot] & 0x80) ? slot : -1;
}

static void cmd_veh(char *a, char *rest)
{
    uint32_t v = vehicle;
    if (!a) { out("veh <modell> | veh off | veh health|engine|lights|lock|driver|speed|type <wert>"); return; }
    if (!strcasecmp(a, "off") || !strcasecmp(a, "aus")) { wr32(G_VEHICLE_PTR, 0); out("[Fahrzeug] ausgestiegen"); return; }
    if (isdigit((unsigned char)a[0])) {
        memset(P(v), 0, 0x600);
        wr16(v + V_MODEL, (uint16_t)atoi(a));
        wrf(v + V_HEALTH, 1000.0f);
        wr32(v + V_DRIVER, local_ped);
        *(unsigned char *)P(v + V_ENGINE) = 0x18;
        wr32(v + V_LOCKED, 1);
        wr32(G_VEHICLE_PTR, v);
        out("[Fahrzeug] Modell %d, Fahrer, Motor an", atoi(a));
        return;
    }
    if (!rest) { out("[Fehler] Wert fehlt"); return; }
    if (!strcasecmp(a, "health")) wrf(v + V_HEALTH, strtof(rest, NULL));
    else if (!strcasecmp(a, "engine")) *(unsigned char *)P(v + V_ENGINE) = on_off(rest) ? 0x18 : 0x08;
    else if (!strcasecmp(a, "lights")) wr32(v + V_LIGHTS, on_off(rest) ? 1 : 0);
    else if (!strcasecmp(a, "lock")) wr32(v + V_LOCKED, on_off(rest) ? 2 : 1);
    else if (!strcasecmp(a, "driver")) wr32(v + V_DRIVER, on_off(rest) ? local_ped : 0);
    else if (!strcasecmp(a, "speed")) { wrf(v + V_SPEED, strtof(rest, NULL) / 143.0f); wrf(v + V_SPEED + 4, 0); wrf(v + V_SPEED + 8, 0); }
    else if (!strcasecmp(a, "type")) *(unsigned char *)P(v + V_TYPE) = (unsigned char)atoi(rest);
    else { out("[Fehler] unbekanntes Fahrzeugfeld %s", a); return; }
    out("[Fahrzeug] %s = %s", a, rest);
}

static void cmd_ped(char *a, char *rest)
{
    if (a && !strcasecmp(a, "add")) {
        int slot = ped_new(rest ? atoi(rest) : 0);
        if (slot < 0) out("[Fehler] Ped-Pool voll");
        else out("[Ped] #%d angelegt (0x%08X)", slot, ped_at(slot));
        return;
    }
    if (a && !strcasecmp(a, "del")) {
        int slot = ped_ref(rest);
        if (slot < 0 || ped_at(slot) == local_ped) { out("[Fehler] kein solcher Ped"); return; }
        for (int i = 0; i < MAX_PLAYERS; i++) if (ped_slot_of(player_ped(i)) == slot) { out("[Fehler] Ped gehört Spieler %d (player del)", i); return; }
        ped_free(slot);
        out("[Ped] #%d entfernt", slot);
        return;
    }
    int slot = ped_ref(a);
    if (slot < 0) { out("[Fehler] ped add [skin] | ped del <nr> | ped <nr>|p<id> state=<n> weapon=<n> damager=me|0|<nr>|p<id> health=<f> armor=<f> skin=<n>"); return; }
    uint32_t p = ped_at(slot);
    char *save = NULL;
    for (char *kv = rest ? strtok_r(rest, " ", &save) : NULL; kv; kv = strtok_r(NULL, " ", &save)) {
        char *val = strchr(kv, '=');
        if (!val) { out("[Fehler] feld=wert erwartet: %s", kv); continue; }
        *val++ = 0;
        if (!strcasecmp(kv, "state")) wr32(p + PED_STATE, (uint32_t)atoi(val));
        else if (!strcasecmp(kv, "weapon")) wr32(p + PED_WEAPON, (uint32_t)atoi(val));
        else if (!strcasecmp(kv, "health")) wrf(p + PED_HEALTH, strtof(val, NULL));
        else if (!strcasecmp(kv, "armor")) wrf(p + PED_ARMOR, strtof(val, NULL));
        else if (!strcasecmp(kv, "skin")) wr16(p + PED_SKIN, (uint16_t)atoi(val));
        else if (!strcasecmp(kv, "damager")) {
            int d = !strcasecmp(val, "me") || !strcasecmp(val, "ich") ? ped_slot_of(local_ped) : !strcmp(val, "0") ? -1 : ped_ref(val);
            wr32(p + PED_DAMAGER, d < 0 ? 0 : ped_at(d));
        } else { out("[Fehler] unbekanntes Feld %s", kv); continue; }
        out("[Ped] #%d %s = %s", slot, kv, val);
    }
}

static void cmd_zone(char *a, char *rest)
{
    if (a && !strcasecmp(a, "add") && rest) {
        float c[4];
        unsigned color = 0xAA0000FF, alt = 0xAA0000FF;
        char *end = rest;
        for (int i = 0; i < 4; i++) c[i] = strtof(end, &end);
        char *col = strtok(end, " "), *col2 = strtok(NULL, " ");
        if (col) color = alt = (unsigned)strtoul(col, NULL, 16);
        if (col2) alt = (unsigned)strtoul(col2, NULL, 16);
        for (int i = 0; i < 1024; i++) {
            if (rd32(zonepool + (uint32_t)i * 4)) continue;
            uint32_t z = arena_alloc(24);
            for (int k = 0; k < 4; k++) wrf(z + (uint32_t)k * 4, c[k]);
            wr32(z + 16, color);
            wr32(z + 20, alt);
            wr32(zonepool + (uint32_t)i * 4, z);
            wr32(zonepool + 4096 + (uint32_t)i * 4, 1);
            out("[Gangzone] #%d %.1f %.1f %.1f %.1f Farbe %08X/%08X", i, c[0], c[1], c[2], c[3], color, alt);
            return;
        }
        out("[Fehler] Gangzonen voll");
        return;
    }
    if (a && !strcasecmp(a, "del") && rest) {
        int i = atoi(rest);
        if (i < 0 || i >= 1024 || !rd32(zonepool + (uint32_t)i * 4)) { out("[Fehler] keine Gangzone %d", i); return; }
        arena_free(rd32(zonepool + (uint32_t)i * 4));
        wr32(zonepool + (uint32_t)i * 4, 0);
        wr32(zonepool + 4096 + (uint32_t)i * 4, 0);
        out("[Gangzone] #%d entfernt", i);
        return;
    }
    out("[Fehler] zone add <x1> <y1> <x2> <y2> [<farbe> [<farbe2>]] | zone del <id>");
}

static void cmd_player(char *a, char *rest)
{
    char *save = NULL, *sid = rest ? strtok_r(rest, " ", &save) : NULL;
    int id = sid ? atoi(sid) : -1;
    if (!a || !sid || id < 0 || id >= MAX_PLAYERS) { out("[Fehler] player add <id> <name> [<skin>] | player del <id>"); return; }
    if (!strcasecmp(a, "del")) {
        if (!players[id]) { out("[Fehler] kein Spieler %d", id); return; }
        player_remove(id);
        out("[Spieler] %d entfernt", id);
        return;
    }
    char *name = strtok_r(NULL, " ", &save), *skin = strtok_r(NULL, " ", &save), ansi[64];
    if (strcasecmp(a, "add") || !name) { out("[Fehler] player add <id> <name> [<skin>]"); return; }
    if (id == (int16_t)rd16(playerpool + LOCAL_ID_OFF)) { out("[Fehler] %d ist die eigene ID", id); return; }
    to_ansi(name, ansi, 25);
    int ps = player_add(id, ansi, skin ? atoi(skin) : -1);
    if (ps >= 0) out("[Spieler] %d %s, Skin %d, Ped #%d (0x%08X)", id, name, atoi(skin), ps, ped_at(ps));
    else out("[Spieler] %d %s, nicht gestreamt", id, name);
}

/* A dialog from the server: dialog [id=<n>] <style> <caption>|<text>[|<button1>[|<button2>]] */
static void cmd_dialog(char *rest)
{
    unsigned id = 1;
    char *p = rest;
    if (p && !strncasecmp(p, "id=", 3)) { id = (unsigned)strtoul(p + 3, &p, 10); while (*p == ' ') p++; }
    if (!p || !isdigit((unsigned char)*p)) { out("[Fehler] dialog [id=<n>] <stil> <titel>|<text>[|<knopf1>[|<knopf2>]]"); return; }
    unsigned style = (unsigned)strtoul(p, &p, 10);
    while (*p == ' ') p++;
    char *parts[4] = { p, "", "Ok", "" };
    for (int i = 1; i < 4; i++) {
        char *bar = strchr(parts[i - 1], '|');
        if (!bar) break;
        *bar = 0;
        parts[i] = bar + 1;
    }
    unescape(parts[1]);
    static char caption[65], text[4096], b1[128], b2[128];
    to_ansi(parts[0], caption, sizeof caption);
    to_ansi(parts[1], text, sizeof text);
    to_ansi(parts[2], b1, sizeof b1);
    to_ansi(parts[3], b2, sizeof b2);
    show_dialog(id, style, caption, text, b1, b2, 1);
}

static void quit_game(int code)
{
    if (listen_fd >= 0) close(listen_fd);
    unlink(sock_path);
    unlink(pid_path);
    out("gta_sa beendet");
    _exit(code);
}

static void on_signal(int sig)
{
    unlink(sock_path);
    unlink(pid_path);
    _exit(128 + sig);
}

/* One console command (also run for `on` rules). */
static void exec_command(char *line)
{
    size_t len = strlen(line);
    while (len && (line[len - 1] == '\n' || line[len - 1] == '\r')) line[--len] = 0;
    while (*line == ' ') line++;
    if (!*line || *line == ';') return;
    char *rest = strchr(line, ' ');
    if (rest) { *rest++ = 0; while (*rest == ' ') rest++; if (!*rest) rest = NULL; }
    char *cmd = line, ansi[4200];

    if (!strcmp(cmd, "help") || !strcmp(cmd, "?")) { print_help(); return; }
    if (!strcmp(cmd, "quit") || !strcmp(cmd, "exit")) quit_game(0);
    if (!strcmp(cmd, "status")) { print_status(); return; }

    /* player input: through the hooks, without the state lock */
    if (!strcmp(cmd, "type")) { if (rest) type_text(rest); show_input_if_dirty(); return; }
    if (!strcmp(cmd, "say")) {
        press('T', 0, 0);
        if (rest) type_text(rest);
        press(0x0D, 0, 0);
        show_input_if_dirty();
        return;
    }
    if (!strcmp(cmd, "key") || !strcmp(cmd, "press")) {
        char *save = NULL;
        int first = 1;
        for (char *spec = rest ? strtok_r(rest, " ", &save) : NULL; spec; spec = strtok_r(NULL, " ", &save)) {
            int mods, vk = parse_spec(spec, &mods);
            if (vk < 0) { out("[Fehler] unbekannte Taste %s", spec); break; }
            if (!first) msleep(50);
            first = 0;
            press(vk, mods, 50);
        }
        show_input_if_dirty();
        return;
    }
    if (!strcmp(cmd, "hold") || !strcmp(cmd, "release")) {
        int mods, vk = rest ? parse_spec(rest, &mods) : -1;
        if (vk < 0) { out("[Fehler] unbekannte Taste %s", rest ? rest : ""); return; }
        key_event(vk, 0, cmd[0] == 'r', 0);
        char name[32];
        vk_name(vk, name, sizeof name);
        out("[Taste] %s %s", name, cmd[0] == 'r' ? "losgelassen" : "gehalten");
        show_input_if_dirty();
        return;
    }
    if (!strcmp(cmd, "on")) {
        char *arrow = rest ? strstr(rest, "=>") : NULL;
        if (!arrow) { out("[Fehler] on <gesendeter Text> => <Befehl>"); return; }
        char *end = arrow;
        while (end > rest && end[-1] == ' ') end--;
        *end = 0;
        char *command = arrow + 2;
        while (*command == ' ') command++;
        struct rule *r = calloc(1, sizeof *r);
        to_ansi(rest, ansi, CHAT_MAX + 2);
        r->text = strdup(ansi);
        r->command = strdup(command);
        pthread_mutex_lock(&g_state);
        struct rule **t = &rules;
        while (*t) t = &(*t)->next;
        *t = r;
        pthread_mutex_unlock(&g_state);
        out("[Server] bei \"%s\": %s", rest, command);
        return;
    }

    pthread_mutex_lock(&g_state);
    if (!strcmp(cmd, "focus")) {
        focus = on_off(rest);
        out("[Fokus] %s", focus ? "Spiel im Vordergrund" : "Spiel im Hintergrund");
    } else if (!strcmp(cmd, "chat")) {
        to_ansi(rest ? rest : "", ansi, sizeof ansi);
        add_chat_line(ansi);
    } else if (!strcmp(cmd, "dialog")) {
        cmd_dialog(rest);
    } else if (!strcmp(cmd, "pick")) {
        int n = rest ? atoi(rest) : 0;
        if (!dialog_open()) out("[Fehler] kein Dialog offen");
        else if (n < 1 || n > 256) out("[Fehler] pick <n> (ab 1)");
        else { ((unsigned char *)P(dlg_list))[LIST_INDEX] = (unsigned char)(n - 1); out("[Dialog] Eintrag %d gewählt", n); }
    } else if (!strcmp(cmd, "close")) {
        close_dialog(rest ? atoi(rest) : 0);
    } else if (!strcmp(cmd, "name") && rest) {
        to_ansi(rest, ansi, 25);
        set_name(ansi);
        out("[Wert] Name %s", u8(ansi));
    } else if (!strcmp(cmd, "id") && rest) {
        int id = atoi(rest);
        if (id < 0 || id >= MAX_PLAYERS || players[id]) out("[Fehler] ID %d ungültig oder vergeben", id);
        else { wr16(playerpool + LOCAL_ID_OFF, (uint16_t)id); out("[Wert] ID %d", id); }
    } else if (!strcmp(cmd, "ping") && rest) {
        wr32(playerpool + LOCAL_PING_OFF, (uint32_t)atoi(rest)); out("[Wert] Ping %s", rest);
    } else if (!strcmp(cmd, "score") && rest) {
        wr32(playerpool + LOCAL_SCORE_OFF, (uint32_t)atoi(rest)); out("[Wert] Score %s", rest);
    } else if (!strcmp(cmd, "money") && rest) {
        wr32(G_MONEY, (uint32_t)atoi(rest)); out("[Wert] Geld %s", rest);
    } else if (!strcmp(cmd, "health") && rest) {
        wrf(local_ped + PED_HEALTH, strtof(rest, NULL)); out("[Wert] Leben %s", rest);
    } else if (!strcmp(cmd, "armor") && rest) {
        wrf(local_ped + PED_ARMOR, strtof(rest, NULL)); out("[Wert] Rüstung %s", rest);
    } else if (!strcmp(cmd, "skin") && rest) {
        wr16(local_ped + PED_SKIN, (uint16_t)atoi(rest)); out("[Wert] Skin %s", rest);
    } else if (!strcmp(cmd, "weapon") && rest) {
        wr32(local_ped + PED_WEAPON, (uint32_t)atoi(rest)); out("[Wert] letzte Schadenswaffe %s", rest);
    } else if (!strcmp(cmd, "interior") && rest) {
        wr32(G_INTERIOR, (uint32_t)atoi(rest)); out("[Wert] Interior %s", rest);
    } else if (!strcmp(cmd, "menu") && rest) {
        *(unsigned char *)P(G_MENU) = (unsigned char)on_off(rest); out("[Wert] Menü %s", on_off(rest) ? "offen" : "zu");
    } else if (!strcmp(cmd, "pos") && rest) {
        char *end = rest;
        float x = strtof(end, &end), y = strtof(end, &end), z = strtof(end, &end);
        wrf(G_POSITION, x); wrf(G_POSITION + 4, y); wrf(G_POSITION + 8, z);
        out("[Wert] Position %.2f %.2f %.2f", x, y, z);
    } else if (!strcmp(cmd, "gametext") && rest) {
        char *text = NULL;
        int n = (int)strtol(rest, &text, 10);
        while (text && *text == ' ') text++;
        if (n < 1 || n > 4) out("[Fehler] gametext <1-4> [<text>]");
        else {
            to_ansi(text ? text : "", ansi, 128);
            memset(P(G_GAMETEXT + (uint32_t)(n - 1) * 0x80), 0, 0x80);
            strcpy(P(G_GAMETEXT + (uint32_t)(n - 1) * 0x80), ansi);
            out("[Spieltext %d] %s", n, u8(ansi));
        }
    } else if (!strcmp(cmd, "veh")) {
        char *a = rest ? strtok(rest, " ") : NULL, *v = a ? strtok(NULL, "") : NULL;
        cmd_veh(a, v);
    } else if (!strcmp(cmd, "ped")) {
        char *a = rest ? strtok(rest, " ") : NULL, *v = a ? strtok(NULL, "") : NULL;
        cmd_ped(a, v);
    } else if (!strcmp(cmd, "zone")) {
        char *a = rest ? strtok(rest, " ") : NULL, *v = a ? strtok(NULL, "") : NULL;
        cmd_zone(a, v);
    } else if (!strcmp(cmd, "player")) {
        char *a = rest ? strtok(rest, " ") : NULL, *v = a ? strtok(NULL, "") : NULL;
        cmd_player(a, v);
    } else {
        out("[Fehler] unbekannter Befehl: %s (help zeigt alle)", cmd);
    }
    pthread_mutex_unlock(&g_state);
}

int main(int argc, char **argv)
{
    (void)argc; (void)argv;
    setvbuf(stdout, NULL, _IOLBF, 0);
    signal(SIGPIPE, SIG_IGN);
    const char *d = getenv("WINSTUB_DIR");
    snprintf(dir_path, sizeof dir_path, "%s", d && *d ? d : "/tmp/winstub");
    mkdir(dir_path, 0755);
    snprintf(sock_path, sizeof sock_path, "%s/game.sock", dir_path);
    snprintf(pid_path, sizeof pid_path, "%s/game.pid", dir_path);

    /* one game at a time: a live game.sock means another stand-in runs */
    struct sockaddr_un addr = { .sun_family = AF_UNIX };
    if (strlen(sock_path) >= sizeof addr.sun_path) { fprintf(stderr, "gta_sa: Pfad zu lang: %s\n", sock_path); return 1; }
    memcpy(addr.sun_path, sock_path, strlen(sock_path) + 1);
    int probe = socket(AF_UNIX, SOCK_STREAM | SOCK_CLOEXEC, 0);
    if (!connect(probe, (struct sockaddr *)&addr, sizeof addr)) {
        fprintf(stderr, "gta_sa: es läuft schon ein Spiel (%s)\n", sock_path);
        return 1;
    }
    close(probe);
    unlink(sock_path);

    setup_memory();

    const char *home = getenv("HOME");
    char *p = chatlog_path + snprintf(chatlog_path, sizeof chatlog_path, "%s/GTA San Andreas User Files", home ? home : ".");
    mkdir(chatlog_path, 0755);
    strcpy(p, "/SAMP");
    mkdir(chatlog_path, 0755);
    strcat(p, "/chatlog.txt");
    FILE *f = fopen(chatlog_path, "wb");      /* SA-MP starts a new chat log with every game */
    if (f) fclose(f);

    listen_fd = socket(AF_UNIX, SOCK_STREAM | SOCK_CLOEXEC, 0);
    if (bind(listen_fd, (struct sockaddr *)&addr, sizeof addr) || listen(listen_fd, 64)) {
        fprintf(stderr, "gta_sa: %s: %s\n", sock_path, strerror(errno));
        return 1;
    }
    f = fopen(pid_path, "w");
    if (f) { fprintf(f, "%d\n", (int)getpid()); fclose(f); }
    signal(SIGTERM, on_signal);
    signal(SIGINT, on_signal);
    signal(SIGHUP, on_signal);

    pthread_t t;
    pthread_create(&t, NULL, accept_thread, NULL);
    pthread_create(&t, NULL, game_loop, NULL);

    out("gta_sa bereit (PID %d)", (int)getpid());
    out("Chatlog: %s", chatlog_path);

    char *line = NULL;
    size_t cap = 0;
    while (getline(&line, &cap, stdin) >= 0) exec_command(line);
    /* no console any more: the game runs on until `quit` through an `on` rule, /q or a signal */
    for (;;) pause();
}
