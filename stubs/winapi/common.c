/* Stand-in for the Windows API under Mono on Linux: helpers shared by libkernel32, libuser32 and
 * libwinmm (UTF-16 strings, requests to the GTA:SA:MP stand-in on $WINSTUB_DIR/game.sock). */
#include "winapi.h"
#include "charset.h"

#include <errno.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <sys/un.h>
#include <unistd.h>

size_t u16len(const char16_t *s)
{
    size_t n = 0;
    while (s[n]) n++;
    return n;
}

char *u16_to_utf8(const char16_t *s)
{
    if (!s) return NULL;
    size_t n = u16len(s);
    char *out = malloc(n * 3 + 1), *p = out;
    for (size_t i = 0; i < n; i++) {
        uint32_t c = s[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < n && s[i + 1] >= 0xDC00 && s[i + 1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (s[++i] - 0xDC00);
        p = put_utf8(p, c);
    }
    *p = 0;
    return out;
}

const char *winstub_dir(void)
{
    const char *d = getenv("WINSTUB_DIR");
    return d && *d ? d : "/tmp/winstub";
}

int game_send(const char *line)
{
    struct sockaddr_un addr = { .sun_family = AF_UNIX };
    snprintf(addr.sun_path, sizeof addr.sun_path, "%s/game.sock", winstub_dir());
    int fd = socket(AF_UNIX, SOCK_STREAM | SOCK_CLOEXEC, 0);
    if (fd < 0) return -1;
    if (connect(fd, (struct sockaddr *)&addr, sizeof addr) < 0) goto fail;
    size_t len = strlen(line);
    char *msg = malloc(len + 1);
    memcpy(msg, line, len);
    msg[len] = '\n';
    size_t done = 0;
    while (done <= len) {
        ssize_t w = send(fd, msg + done, len + 1 - done, MSG_NOSIGNAL);
        if (w < 0 && errno == EINTR) continue;
        if (w <= 0) { free(msg); goto fail; }
        done += w;
    }
    free(msg);
    return fd;
fail:;
    int e = errno;
    close(fd);
    errno = e;
    return -1;
}

int read_line(int fd, char *buf, size_t cap)
{
    size_t n = 0;
    for (;;) {
        char c;
        ssize_t r = read(fd, &c, 1);
        if (r < 0 && errno == EINTR) continue;
        if (r < 0) return -1;
        if (r == 0) { errno = ECONNRESET; return -1; }
        if (c == '\n') break;
        if (n + 1 < cap) buf[n++] = c;
    }
    buf[n] = 0;
    return 0;
}

int game_request(const char *line, char *reply, size_t cap)
{
    int fd = game_send(line);
    if (fd < 0) return -1;
    int rc = read_line(fd, reply, cap);
    int e = errno;
    close(fd);
    errno = e;
    return rc;
}
