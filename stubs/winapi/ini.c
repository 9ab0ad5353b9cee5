/* Stand-in for the INI functions of kernel32.dll under Mono on Linux (part of libkernel32.so):
 * GetPrivateProfileStringW / WritePrivateProfileStringW working on the file like Windows, in the
 * ANSI code page of German Windows (Windows-1252). */
#include "winapi.h"
#include "charset.h"

#include <errno.h>
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

static pthread_mutex_t ini_lock = PTHREAD_MUTEX_INITIALIZER;

/* ---- Windows-1252 ---------------------------------------------------------------------------- */

static char *u16_to_1252(const char16_t *s)
{
    if (!s) return NULL;
    size_t n = u16len(s);
    char *out = malloc(n + 1);
    for (size_t i = 0; i < n; i++) out[i] = (char)to_1252(s[i]);
    out[n] = 0;
    return out;
}

/* Case-insensitive compare of Windows-1252 text. */
static unsigned char fold(unsigned char c)
{
    if ((c >= 'a' && c <= 'z') || (c >= 0xE0 && c <= 0xFE && c != 0xF7)) return c - 0x20;
    if (c == 0x9A || c == 0x9C || c == 0x9E) return c - 0x10;
    if (c == 0xFF) return 0x9F;
    return c;
}

static int same(const char *a, size_t alen, const char *b)
{
    if (strlen(b) != alen) return 0;
    for (size_t i = 0; i < alen; i++) if (fold(a[i]) != fold(b[i])) return 0;
    return 1;
}

/* ---- the file as lines ----------------------------------------------------------------------- */

struct line { const char *s; size_t len, eol; };

struct file {
    char *data;
    size_t size, count;
    struct line *lines;
};

static int load(const char *path, struct file *f)
{
    memset(f, 0, sizeof *f);
    FILE *fp = fopen(path, "rb");
    if (!fp) return -1;
    size_t cap = 4096;
    f->data = malloc(cap);
    size_t r;
    while ((r = fread(f->data + f->size, 1, cap - f->size, fp)) > 0) {
        f->size += r;
        if (f->size == cap) f->data = realloc(f->data, cap *= 2);
    }
    fclose(fp);
    f->lines = malloc((f->size + 1) * sizeof *f->lines);
    for (size_t i = 0; i < f->size;) {
        struct line *l = &f->lines[f->count++];
        l->s = f->data + i;
        const char *nl = memchr(l->s, '\n', f->size - i);
        size_t end = nl ? (size_t)(nl - f->data) : f->size;
        l->len = end - i;
        l->eol = nl ? 1 : 0;
        if (nl && l->len && l->s[l->len - 1] == '\r') { l->len--; l->eol++; }
        i += l->len + l->eol;
    }
    return 0;
}

static void unload(struct file *f)
{
    free(f->data);
    free(f->lines);
}

static int is_blank(char c) { return c == ' ' || c == '\t'; }

static void trim(const char **s, size_t *len)
{
    while (*len && is_blank(**s)) { (*s)++; (*len)--; }
    while (*len && is_blank((*s)[*len - 1])) (*len)--;
}

/* "[name]" -> 1 and the trimmed name. */
static int section_of(const struct line *l, const char **name, size_t *len)
{
    const char *s = l->s;
    size_t n = l->len;
    trim(&s, &n);
    if (!n || *s != '[') return 0;
    const char *end = memchr(s, ']', n);
    *name = s + 1;
    *len = (end ? (size_t)(end - s) : n) - 1;
    trim(name, len);
    return 1;
}

/* "key=value" -> 1 and the trimmed key and value. */
static int key_of(const struct line *l, const char **key, size_t *klen, const char **value, size_t *vlen)
{
    const char *s = l->s, *eq = memchr(l->s, '=', l->len);
    size_t n = l->len;
    trim(&s, &n);
    if (!eq || (n && *s == '[')) return 0;
    *key = l->s;
    *klen = eq - l->s;
    trim(key, klen);
    *value = eq + 1;
    *vlen = l->s + l->len - (eq + 1);
    trim(value, vlen);
    return 1;
}

/* First line of the section's body and the end (next section or end of file); -1 when missing. */
static long find_section(const struct file *f, const char *section, size_t *end)
{
    long start = -1;
    for (size_t i = 0; i < f->count; i++) {
        const char *name;
        size_t len;
        if (!section_of(&f->lines[i], &name, &len)) continue;
        if (start >= 0) { *end = i; return start; }
        if (same(name, len, section)) start = i + 1;
    }
    *end = f->count;
    return start;
}

static long find_key(const struct file *f, size_t from, size_t to, const char *key)
{
    for (size_t i = from; i < to; i++) {
        const char *k, *v;
        size_t kl, vl;
        if (key_of(&f->lines[i], &k, &kl, &v, &vl) && same(k, kl, key)) return i;
    }
    return -1;
}

/* ---- GetPrivateProfileStringW ---------------------------------------------------------------- */

static DWORD copy_string(char16_t *out, DWORD size, const char *s, size_t len)
{
    DWORD n = len < size - 1 ? (DWORD)len : size - 1;
    for (DWORD i = 0; i < n; i++) out[i] = from_1252(s[i]);
    out[n] = 0;
    return n;
}

/* names: each NUL-terminated, len bytes in all; the result ends with two NULs. */
static DWORD copy_list(char16_t *out, DWORD size, const char *names, size_t len)
{
    if (len + 1 <= size) {
        for (size_t i = 0; i < len; i++) out[i] = from_1252(names[i]);
        out[len] = 0;
        if (!len && size > 1) out[1] = 0;
        return (DWORD)len;
    }
    /* too small: the last name is cut, followed by two NULs, and the result is size - 2 */
    if (size < 2) { out[0] = 0; return 0; }
    for (DWORD i = 0; i < size - 2; i++) out[i] = from_1252(names[i]);
    out[size - 2] = out[size - 1] = 0;
    return size - 2;
}

EXPORT DWORD GetPrivateProfileStringW(const char16_t *section, const char16_t *key, const char16_t *defaultValue,
                                      char16_t *out, DWORD size, const char16_t *fileName)
{
    if (!out || !size) return 0;
    char *path = u16_to_utf8(fileName), *sec = u16_to_1252(section), *k = u16_to_1252(key);
    struct file f = { 0 };
    pthread_mutex_lock(&ini_lock);
    int loaded = path && load(path, &f) == 0;
    int e = loaded ? 0 : ENOENT;
    DWORD result;
    if (!sec || !k) {
        /* all section names, or all keys of the section */
        char *names = malloc(f.size + 1);
        size_t len = 0, end = f.count;
        long start = !loaded ? -1 : sec ? find_section(&f, sec, &end) : 0;
        for (size_t i = start < 0 ? end : (size_t)start; loaded && i < end; i++) {
            const char *name, *v;
            size_t nl, vl;
            if (sec ? !key_of(&f.lines[i], &name, &nl, &v, &vl) : !section_of(&f.lines[i], &name, &nl)) continue;
            memcpy(names + len, name, nl);
            len += nl;
            names[len++] = 0;
        }
        result = copy_list(out, size, names, len);
        free(names);
    } else {
        size_t end;
        long line = -1, start = loaded ? find_section(&f, sec, &end) : -1;
        if (start >= 0) line = find_key(&f, start, end, k);
        if (line >= 0) {
            const char *kk, *v;
            size_t kl, vl;
            key_of(&f.lines[line], &kk, &kl, &v, &vl);
            /* surrounding quotes are removed */
            if (vl >= 2 && (*v == '"' || *v == '\'') && v[vl - 1] == *v) { v++; vl -= 2; }
            result = copy_string(out, size, v, vl);
        } else {
            /* the default without trailing blanks */
            size_t dl = defaultValue ? u16len(defaultValue) : 0;
            while (dl && defaultValue[dl - 1] == ' ') dl--;
            result = dl < size - 1 ? (DWORD)dl : size - 1;
            if (result) memcpy(out, defaultValue, result * sizeof *out);
            out[result] = 0;
            e = ENOENT;
        }
    }
    if (loaded) unload(&f);
    pthread_mutex_unlock(&ini_lock);
    free(path);
    free(sec);
    free(k);
    errno = e;
    return result;
}

/* ---- WritePrivateProfileStringW -------------------------------------------------------------- */

struct out { char *p; size_t n, cap; };

static void put(struct out *o, const char *s, size_t n)
{
    if (o->n + n > o->cap) o->p = realloc(o->p, o->cap = (o->n + n) * 2 + 64);
    memcpy(o->p + o->n, s, n);
    o->n += n;
}

static void puts_(struct out *o, const char *s) { put(o, s, strlen(s)); }

/* Value NULL deletes the key, key NULL deletes the section; new keys go after the section's last
 * line that is not blank, new sections to the end of the file; other lines are kept as they are. */
static BOOL write_string(const char *path, const char *sec, const char *key, const char *value)
{
    struct file f;
    if (load(path, &f) != 0) {
        if (errno != ENOENT) return 0;
        if (!key || !value) return 1;
    }
    size_t end = 0;
    long start = find_section(&f, sec, &end);
    long line = start >= 0 && key ? find_key(&f, start, end, key) : -1;
    long drop_from = -1, drop_to = -1, insert_after = -1;
    if (!key) {
        if (start < 0) { unload(&f); return 1; }
        drop_from = start - 1;
        drop_to = end;
    } else if (!value) {
        if (line < 0) { unload(&f); return 1; }
        drop_from = line;
        drop_to = line + 1;
    } else if (line < 0 && start >= 0) {
        insert_after = start - 1;
        for (long i = start; i < (long)end; i++) {
            const char *s = f.lines[i].s;
            size_t n = f.lines[i].len;
            trim(&s, &n);
            if (n) insert_after = i;
        }
    }
    struct out o = { 0 };
    for (size_t i = 0; i < f.count; i++) {
        const struct line *l = &f.lines[i];
        if ((long)i >= drop_from && (long)i < drop_to) continue;
        if ((long)i == line && value) {
            const char *k, *v;
            size_t kl, vl;
            key_of(l, &k, &kl, &v, &vl);
            put(&o, k, kl);
            puts_(&o, "=");
            puts_(&o, value);
            put(&o, l->eol ? l->s + l->len : "\r\n", l->eol ? l->eol : 2);
            continue;
        }
        put(&o, l->s, l->len + l->eol);
        if ((long)i == insert_after) {
            if (!l->eol) puts_(&o, "\r\n");
            puts_(&o, key);
            puts_(&o, "=");
            puts_(&o, value);
            puts_(&o, "\r\n");
        }
    }
    if (key && value && start < 0) {
        if (o.n && o.p[o.n - 1] != '\n') puts_(&o, "\r\n");
        puts_(&o, "[");
        puts_(&o, sec);
        puts_(&o, "]\r\n");
        puts_(&o, key);
        puts_(&o, "=");
        puts_(&o, value);
        puts_(&o, "\r\n");
    }
    unload(&f);
    FILE *fp = fopen(path, "wb");
    BOOL ok = fp && fwrite(o.p, 1, o.n, fp) == o.n;
    int e = errno;
    if (fp && fclose(fp) != 0) { ok = 0; e = errno; }
    free(o.p);
    errno = e;
    return ok;
}

EXPORT BOOL WritePrivateProfileStringW(const char16_t *section, const char16_t *key, const char16_t *value,
                                       const char16_t *fileName)
{
    if (!section) {
        /* (NULL, NULL, NULL, file) only flushes the cache */
        if (!key && !value) return 1;
        errno = EINVAL;
        return 0;
    }
    if (!fileName) { errno = EINVAL; return 0; }
    char *path = u16_to_utf8(fileName), *sec = u16_to_1252(section), *k = u16_to_1252(key), *v = u16_to_1252(value);
    pthread_mutex_lock(&ini_lock);
    BOOL ok = write_string(path, sec, k, v);
    int e = errno;
    pthread_mutex_unlock(&ini_lock);
    free(path);
    free(sec);
    free(k);
    free(v);
    errno = e;
    return ok;
}
