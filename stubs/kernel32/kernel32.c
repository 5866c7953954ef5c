/*
 * kernel32.c - a stand-in for the Windows kernel32 functions this project calls
 * (the INI profile functions and console attach), for running under Mono on Linux.
 * It is NOT the real kernel32 library. Built as libkernel32.so and placed beside each
 * exe, where Mono finds it for Declare ... Lib "kernel32" and DllImport("kernel32.dll").
 *
 * Marshaling seen under Mono 6.8 for MyINI's `Declare Unicode ... ByVal String`: the VB
 * compiler makes every ByVal String a ByRef VBByRefStr. Mono passes it as a NUL-terminated
 * UTF-8 char* (NULL for Nothing). After the call it replaces the managed string with the
 * UTF-8 decoding of exactly <original Length> bytes of that buffer, embedded NULs
 * included, and throws if those bytes are not valid UTF-8. (It also throws a
 * NullReferenceException for a Nothing argument, after this code has run.) Hence:
 *  - counts returned are in UTF-16 units; nSize is also used as the byte capacity (the
 *    UTF-8 form of a string nSize characters long has at least nSize bytes);
 *  - text copied out is valid UTF-8, cut only at character boundaries;
 *  - string arguments are trimmed in place before returning (see settle()).
 */
#define _XOPEN_SOURCE 700
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>
#include <sys/stat.h>
#include <sys/types.h>
#include <limits.h>

typedef struct { char *s; size_t n; } Line;
typedef struct { Line *v; size_t n, cap; int crlf, bom; } Ini;

/* ---------- UTF-8 helpers ---------- */

/* Length of the valid UTF-8 character at s (n bytes available), or 0 if invalid. */
static size_t u8seq(const unsigned char *s, size_t n)
{
    unsigned c = s[0];
    unsigned long cp;
    size_t len, i;
    if (c < 0x80) return 1;
    if (c >= 0xC2 && c <= 0xDF) { len = 2; cp = c & 0x1F; }
    else if (c >= 0xE0 && c <= 0xEF) { len = 3; cp = c & 0x0F; }
    else if (c >= 0xF0 && c <= 0xF4) { len = 4; cp = c & 0x07; }
    else return 0;
    if (len > n) return 0;
    for (i = 1; i < len; i++) {
        if ((s[i] & 0xC0) != 0x80) return 0;
        cp = (cp << 6) | (s[i] & 0x3F);
    }
    if ((len == 3 && (cp < 0x800 || (cp >= 0xD800 && cp <= 0xDFFF))) ||
        (len == 4 && (cp < 0x10000 || cp > 0x10FFFF)))
        return 0;
    return len;
}

/* Byte length of the character that starts with lead byte c (Mono-produced text). */
static size_t leadlen(unsigned char c)
{
    return c < 0x80 ? 1 : c < 0xE0 ? 2 : c < 0xF0 ? 3 : 4;
}

/* UTF-16 length of a NUL-terminated UTF-8 string. */
static size_t units16(const char *s)
{
    size_t u = 0;
    for (; *s; s++) {
        unsigned char c = (unsigned char)*s;
        if ((c & 0xC0) != 0x80) u += c >= 0xF0 ? 2 : 1;
    }
    return u;
}

/* Make the first L bytes of s valid UTF-8 by zeroing a character that is cut at L,
 * along with any stray continuation bytes. */
static void settle_len(char *s, size_t L)
{
    size_t i = 0, k;
    while (i < L) {
        unsigned char c = (unsigned char)s[i];
        if ((c & 0xC0) == 0x80) { s[i++] = 0; continue; }
        k = leadlen(c);
        if (i + k > L) { memset(s + i, 0, L - i); break; }
        i += k;
    }
}

/* Mono copies each string argument back by decoding <managed Length> bytes of the buffer
 * it passed in, which is freed right after. For non-ASCII text that many bytes ends in the
 * middle of a character and the copy-back throws. So the buffer is cut to whole characters
 * first. Only the callee's own ByVal copy in MyINI sees the change. */
static void settle(char *s)
{
    if (s) settle_len(s, units16(s));
}

/* Append n bytes of file text to out[*pos..cap). Invalid bytes become '?'. Stops before
 * the first character that does not fit; returns 1 if everything fit. */
static int put(char *out, size_t cap, size_t *pos, const char *src, size_t n, size_t *units)
{
    size_t i = 0;
    while (i < n) {
        size_t k = u8seq((const unsigned char *)src + i, n - i), w = k;
        const char *p = src + i;
        if (k == 0) { p = "?"; w = k = 1; }
        if (*pos + w > cap) return 0;
        memcpy(out + *pos, p, w);
        *pos += w;
        i += k;
        *units += w == 4 ? 2 : 1;
    }
    return 1;
}

/* ---------- INI text ---------- */

static void trim(const char *s, size_t n, const char **b, size_t *len)
{
    while (n && (*s == ' ' || *s == '\t')) { s++; n--; }
    while (n && (s[n - 1] == ' ' || s[n - 1] == '\t')) n--;
    *b = s;
    *len = n;
}

static int eq_nocase(const char *a, size_t an, const char *b)
{
    size_t i;
    for (i = 0; i < an; i++) {
        unsigned char x = (unsigned char)a[i], y = (unsigned char)b[i];
        if (!y) return 0;
        if (x >= 'A' && x <= 'Z') x += 32;
        if (y >= 'A' && y <= 'Z') y += 32;
        if (x != y) return 0;
    }
    return b[an] == 0;
}

/* If the line is "[name]", give the trimmed name and return 1. */
static int is_section(const Line *l, const char **name, size_t *len)
{
    const char *t, *e;
    size_t n;
    trim(l->s, l->n, &t, &n);
    if (!n || *t != '[') return 0;
    e = memchr(t + 1, ']', n - 1);
    trim(t + 1, e ? (size_t)(e - t - 1) : n - 1, name, len);
    return 1;
}

/* If the line is "key = value" (not a comment), give the trimmed key and value. */
static int is_key(const Line *l, const char **k, size_t *kl, const char **v, size_t *vl)
{
    const char *t, *eq;
    size_t n;
    trim(l->s, l->n, &t, &n);
    if (!n || *t == ';' || *t == '[') return 0;
    eq = memchr(t, '=', n);
    if (!eq) return 0;
    trim(t, (size_t)(eq - t), k, kl);
    trim(eq + 1, n - (size_t)(eq - t) - 1, v, vl);
    /* Like Windows, drop one pair of matching quotes around the value. */
    if (*vl >= 2 && (**v == '"' || **v == '\'') && (*v)[*vl - 1] == **v) { (*v)++; *vl -= 2; }
    return 1;
}

static int is_blank(const Line *l)
{
    const char *t;
    size_t n;
    trim(l->s, l->n, &t, &n);
    return n == 0;
}

/* Insert a copy of the n bytes at s as line number at. */
static int insert_raw(Ini *ini, size_t at, const char *s, size_t n)
{
    char *c = malloc(n + 1);
    if (!c) return 0;
    if (ini->n == ini->cap) {
        size_t nc = ini->cap ? ini->cap * 2 : 16;
        Line *nv = realloc(ini->v, nc * sizeof *nv);
        if (!nv) { free(c); return 0; }
        ini->v = nv;
        ini->cap = nc;
    }
    memcpy(c, s, n);
    c[n] = 0;
    memmove(ini->v + at + 1, ini->v + at, (ini->n - at) * sizeof *ini->v);
    ini->v[at].s = c;
    ini->v[at].n = n;
    ini->n++;
    return 1;
}

/* Insert the line a + b + c. */
static int insert_line(Ini *ini, size_t at, const char *a, const char *b, const char *c)
{
    size_t la = strlen(a), lb = strlen(b), lc = strlen(c);
    char *s = malloc(la + lb + lc + 1);
    int ok;
    if (!s) return 0;
    memcpy(s, a, la);
    memcpy(s + la, b, lb);
    memcpy(s + la + lb, c, lc + 1);
    ok = insert_raw(ini, at, s, la + lb + lc);
    free(s);
    return ok;
}

static void delete_lines(Ini *ini, size_t at, size_t count)
{
    size_t i;
    if (!count) return;
    for (i = at; i < at + count; i++) free(ini->v[i].s);
    memmove(ini->v + at, ini->v + at + count, (ini->n - at - count) * sizeof *ini->v);
    ini->n -= count;
}

static void free_ini(Ini *ini)
{
    delete_lines(ini, 0, ini->n);
    free(ini->v);
}

/* Read the file into lines. Returns 1 if it was read, 0 if missing or unreadable. */
static int load(const char *path, Ini *ini)
{
    FILE *f;
    char *buf = NULL, *p, *end;
    size_t len = 0, cap = 0, r;
    int ok = 1;

    memset(ini, 0, sizeof *ini);
    if (!path || !(f = fopen(path, "rb"))) return 0;
    for (;;) {
        if (len == cap) {
            char *nb = realloc(buf, cap = cap ? cap * 2 : 4096);
            if (!nb) { ok = 0; break; }
            buf = nb;
        }
        r = fread(buf + len, 1, cap - len, f);
        len += r;
        if (r == 0) break;
    }
    if (ferror(f)) ok = 0;
    fclose(f);
    if (!ok) { free(buf); return 0; }

    p = buf;
    end = buf + len;
    if (len >= 3 && memcmp(buf, "\xEF\xBB\xBF", 3) == 0) { ini->bom = 1; p += 3; }
    while (p < end) {
        char *nl = memchr(p, '\n', (size_t)(end - p));
        char *e = nl ? nl : end;
        if (nl && e > p && e[-1] == '\r') { e--; ini->crlf = 1; }
        if (!insert_raw(ini, ini->n, p, (size_t)(e - p))) break;
        p = nl ? nl + 1 : end;
    }
    free(buf);
    return 1;
}

/* Write all lines to a temp file beside the target, then rename it over the target. */
static int save(const char *path, const Ini *ini)
{
    char real[PATH_MAX], *tmp;
    const char *target = realpath(path, real) ? real : path;
    const char *eol = ini->crlf ? "\r\n" : "\n";
    struct stat st;
    FILE *f;
    size_t i;
    int fd, ok;

    tmp = malloc(strlen(target) + 8);
    if (!tmp) return 0;
    strcpy(tmp, target);
    strcat(tmp, ".XXXXXX");
    fd = mkstemp(tmp);
    if (fd >= 0) {
        if (stat(target, &st) == 0) {
            fchmod(fd, st.st_mode & 07777);
        } else {
            mode_t m = umask(0);
            umask(m);
            fchmod(fd, 0666 & ~m);
        }
        f = fdopen(fd, "wb");
    } else {
        f = fopen(target, "wb"); /* folder not writable: write in place */
    }
    if (!f) {
        if (fd >= 0) { close(fd); unlink(tmp); }
        free(tmp);
        return 0;
    }
    ok = !ini->bom || fwrite("\xEF\xBB\xBF", 1, 3, f) == 3;
    for (i = 0; ok && i < ini->n; i++)
        ok = fwrite(ini->v[i].s, 1, ini->v[i].n, f) == ini->v[i].n && fputs(eol, f) >= 0;
    if (fclose(f) != 0) ok = 0;
    if (fd >= 0) {
        if (ok) ok = rename(tmp, target) == 0;
        if (!ok) unlink(tmp);
    }
    free(tmp);
    return ok;
}

static int exists(const char *p)
{
    return access(p, F_OK) == 0;
}

/* The path to use for file: as given, or with '\' turned into '/'. For writing, a
 * missing file may be created if its folder exists. Returns a malloc'ed path or NULL. */
static char *resolve(const char *file, int for_write)
{
    char *conv, *slash, *c;
    int ok;
    if (!file || !*file) return NULL;
    if (exists(file) || !strchr(file, '\\')) {
        if (!for_write && !exists(file)) return NULL;
        conv = malloc(strlen(file) + 1);
        if (conv) strcpy(conv, file);
    } else {
        conv = malloc(strlen(file) + 1);
        if (!conv) return NULL;
        strcpy(conv, file);
        for (c = conv; *c; c++)
            if (*c == '\\') *c = '/';
        if (exists(conv)) return conv;
        if (!for_write) { free(conv); return NULL; }
    }
    if (!conv || exists(conv)) return conv;
    /* New file: its folder must exist. */
    slash = strrchr(conv, '/');
    if (!slash) return conv;
    if (slash == conv) return conv;
    *slash = 0;
    ok = exists(conv);
    *slash = '/';
    if (!ok) { free(conv); return NULL; }
    return conv;
}

/* ---------- exported profile functions ---------- */

int GetPrivateProfileStringW(char *app, char *key, char *def, char *ret, int size, char *file)
{
    Ini ini;
    char *path = resolve(file, 0);
    size_t pos = 0, units = 0, cap, i, ret_len = ret ? units16(ret) : 0;
    int in = 0, have = path && load(path, &ini);

    if (!have) memset(&ini, 0, sizeof ini);
    if (!ret || size <= 0) {
        units = 0;
    } else if (!app || !key) {
        /* NUL-separated list of section names (app NULL) or key names, ending in a double
         * NUL. When it does not fit, it is cut to size-2 bytes and ends in two NULs. */
        int pass, fits = 1;
        for (pass = 0; pass < 2; pass++) {
            cap = pass == 0 ? (size_t)size - 1 : (size >= 2 ? (size_t)size - 2 : 0);
            pos = units = 0;
            fits = 1;
            in = 0;
            for (i = 0; fits && i < ini.n; i++) {
                const char *n, *v;
                size_t nl, vl;
                if (is_section(&ini.v[i], &n, &nl)) {
                    in = app && eq_nocase(n, nl, app);
                    if (!app) fits = put(ret, cap, &pos, n, nl, &units) && put(ret, cap, &pos, "", 1, &units);
                } else if (in && is_key(&ini.v[i], &n, &nl, &v, &vl)) {
                    fits = put(ret, cap, &pos, n, nl, &units) && put(ret, cap, &pos, "", 1, &units);
                }
            }
            if (fits) break;
        }
        if (fits) {
            ret[pos] = 0;
            if (units) units--; /* the last name's NUL is not counted */
            else if (size >= 2) ret[1] = 0;
        } else if (size >= 2) {
            ret[pos] = 0;
            ret[pos + 1] = 0;
        } else {
            ret[0] = 0;
            units = 0;
        }
    } else {
        const char *val = NULL;
        size_t vlen = 0;
        for (i = 0; !val && i < ini.n; i++) {
            const char *n, *v;
            size_t nl, vl;
            if (is_section(&ini.v[i], &n, &nl))
                in = eq_nocase(n, nl, app);
            else if (in && is_key(&ini.v[i], &n, &nl, &v, &vl) && eq_nocase(n, nl, key)) {
                val = v;
                vlen = vl;
            }
        }
        if (!val) {
            val = def ? def : "";
            vlen = strlen(val);
            while (vlen && val[vlen - 1] == ' ') vlen--; /* Windows drops trailing blanks */
        }
        put(ret, (size_t)size - 1, &pos, val, vlen, &units);
        ret[pos] = 0;
    }
    if (ret && size > 0) settle_len(ret, ret_len);
    if (have) free_ini(&ini);
    free(path);
    settle(app);
    settle(key);
    settle(def);
    settle(file);
    return (int)units;
}

int WritePrivateProfileStringW(char *app, char *key, char *value, char *file)
{
    Ini ini;
    char *path = NULL;
    size_t i, sec = (size_t)-1, ins = 0, found = (size_t)-1;
    int ok = 0, changed = 0, in = 0, have;

    if (!app) { ok = !key && !value; goto out; } /* all NULL: flush, nothing to do */
    path = resolve(file, 1);
    if (!path) goto out;
    have = load(path, &ini);
    if (!have) memset(&ini, 0, sizeof ini);

    if (!key) {
        /* Delete every section of that name with all its lines. */
        for (i = 0; i < ini.n;) {
            const char *n;
            size_t nl, j;
            if (is_section(&ini.v[i], &n, &nl) && eq_nocase(n, nl, app)) {
                for (j = i + 1; j < ini.n && !is_section(&ini.v[j], &n, &nl); j++) {}
                delete_lines(&ini, i, j - i);
                changed = 1;
            } else {
                i++;
            }
        }
        ok = 1;
    } else {
        /* found: the key's line; sec: the first section of that name; ins: that
         * section's last non-blank line, after which a new key goes. */
        int first = 0;
        for (i = 0; i < ini.n && found == (size_t)-1; i++) {
            const char *n, *v;
            size_t nl, vl;
            if (is_section(&ini.v[i], &n, &nl)) {
                in = eq_nocase(n, nl, app);
                first = in && sec == (size_t)-1;
                if (first) sec = ins = i;
            } else if (in) {
                if (is_key(&ini.v[i], &n, &nl, &v, &vl) && eq_nocase(n, nl, key)) found = i;
                else if (first && !is_blank(&ini.v[i])) ins = i;
            }
        }
        if (!value) {
            if (found != (size_t)-1) { delete_lines(&ini, found, 1); changed = 1; }
            ok = 1;
        } else {
            char *c;
            for (c = value; *c; c++)
                if (*c == '\r' || *c == '\n') *c = ' '; /* one value, one line */
            if (found != (size_t)-1) {
                /* Keep the key as spelled in the file. */
                const char *n, *v;
                size_t nl, vl;
                char *k;
                is_key(&ini.v[found], &n, &nl, &v, &vl);
                k = malloc(nl + 1);
                if (k) {
                    memcpy(k, n, nl);
                    k[nl] = 0;
                    changed = ok = insert_line(&ini, found + 1, k, "=", value);
                    if (ok) delete_lines(&ini, found, 1);
                    free(k);
                }
            } else if (sec != (size_t)-1) {
                changed = ok = insert_line(&ini, ins + 1, key, "=", value);
            } else {
                changed = ok = insert_line(&ini, ini.n, "[", app, "]") &&
                               insert_line(&ini, ini.n, key, "=", value);
            }
        }
    }
    if (ok && changed) ok = save(path, &ini);
    free_ini(&ini);
out:
    free(path);
    settle(app);
    settle(key);
    settle(value);
    settle(file);
    return ok;
}

/* ---------- console ---------- */

/* A Linux process already shares its parent's terminal, so there is nothing to attach,
 * create or release. */
int AttachConsole(int pid)
{
    (void)pid;
    return 1;
}

int AllocConsole(void)
{
    return 1;
}

int FreeConsole(void)
{
    return 1;
}
