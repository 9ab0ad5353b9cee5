/* Stand-in for the Windows API (kernel32.dll, user32.dll, winmm.dll) under Mono on Linux:
 * shared declarations of the three libraries. Only what the binder calls. */
#ifndef WINAPI_STUB_H
#define WINAPI_STUB_H

#include <stddef.h>
#include <stdint.h>
#include <uchar.h>

#define EXPORT __attribute__((visibility("default")))

typedef int BOOL;
typedef uint32_t DWORD;
typedef void *HANDLE;

/* UTF-16 helpers (Mono passes CharSet.Unicode strings as 2-byte units). */
size_t u16len(const char16_t *s);
/* UTF-16 -> newly allocated UTF-8 (NULL stays NULL). */
char *u16_to_utf8(const char16_t *s);

/* $WINSTUB_DIR, default /tmp/winstub. */
const char *winstub_dir(void);
/* Connects to $WINSTUB_DIR/game.sock and sends one line (without '\n'); fd or -1 + errno. */
int game_send(const char *line);
/* Reads one '\n'-terminated line (without '\n') from fd; 0 or -1 + errno. */
int read_line(int fd, char *buf, size_t cap);
/* One request, one answer line; 0 or -1 + errno. */
int game_request(const char *line, char *reply, size_t cap);

#endif
