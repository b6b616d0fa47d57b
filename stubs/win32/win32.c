/*
 * Stand-in for the Windows user32/kernel32 entry points the program calls,
 * for running under Mono on Linux.
 *
 * One file, built as libkernel32.so and copied as libuser32.so into the
 * program's folder:
 *   gcc -shared -fPIC -O2 -o OUT/libkernel32.so stubs/win32/win32.c
 *   cp OUT/libkernel32.so OUT/libuser32.so
 * Mono 6.8 finds "kernel32" as libkernel32.so and "user32.dll" as
 * libuser32.so in the program folder. "KERNEL32.DLL" it first tries as
 * "kernel32" (so the same file), and only then as __Internal, where
 * LD_PRELOAD=/abs/path/libkernel32.so would also reach it.
 *
 * Window and process calls (AnimateWindow, ReleaseCapture, SendMessage,
 * SetProcessWorkingSetSize, GetCurrentProcess) do nothing and report success.
 *
 * INI calls (GetPrivateProfileString[A], WritePrivateProfileString[A],
 * GetPrivateProfileSectionA) really read and write the file. Strings are byte
 * strings (Mono hands them over as UTF-8). Section and key names compare
 * case-insensitively (ASCII), blanks around names and values are trimmed,
 * lines starting with ';' are comments for key look-up (GetPrivateProfileSectionA
 * hands every non-blank line back, as Windows does), '\' in a path is '/'.
 * A path with no folder is taken from the working folder (Windows would use
 * its own Windows folder). New files get CRLF lines, as Windows writes them;
 * an existing file keeps its own line ends.
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

/* ---- user32 / kernel32 stand-ins: no-ops reporting success ---- */

int AnimateWindow(void *hwnd, int time, int flags) { (void)hwnd; (void)time; (void)flags; return 1; }
int ReleaseCapture(void) { return 1; }
intptr_t SendMessage(void *hwnd, int msg, intptr_t wparam, intptr_t lparam)
{ (void)hwnd; (void)msg; (void)wparam; (void)lparam; return 1; }
int SetProcessWorkingSetSize(void *process, intptr_t min, intptr_t max) { (void)process; (void)min; (void)max; return 1; }
void *GetCurrentProcess(void) { return (void *)(intptr_t)-1; }

/* ---- INI files ---- */

typedef struct { const char *p; size_t n; } span;

static char *fix_path(const char *path)
{
    char *s = strdup(path), *c;
    if (s) for (c = s; *c; c++) if (*c == '\\') *c = '/';
    return s;
}

/* Whole file as a NUL-terminated buffer; NULL when it cannot be read. */
static char *load(const char *path, size_t *len)
{
    char *fp = fix_path(path), *buf = NULL;
    FILE *f = fp ? fopen(fp, "rb") : NULL;
    size_t cap = 0, n = 0, r;
    free(fp);
    if (!f) return NULL;
    for (;;) {
        if (cap - n < 4096) {
            char *nb = realloc(buf, cap = cap * 2 + 4096);
            if (!nb) { free(buf); fclose(f); return NULL; }
            buf = nb;
        }
        r = fread(buf + n, 1, cap - n - 1, f);
        if (r == 0) break;
        n += r;
    }
    fclose(f);
    buf[n] = 0;
    *len = n;
    return buf;
}

static int blank(char c) { return c == ' ' || c == '\t' || c == '\r' || c == '\n'; }

static span trim(const char *p, size_t n)
{
    span s;
    while (n && blank(*p)) { p++; n--; }
    while (n && blank(p[n - 1])) n--;
    s.p = p; s.n = n;
    return s;
}

static int same(span a, const char *b)
{
    span t = trim(b, strlen(b));
    return a.n == t.n && strncasecmp(a.p, t.p, a.n) == 0;
}

/* Line iterator: *pos is the offset of the line; returns 0 at the end.
   line = the text without its line end, next = offset of the next line. */
static int next_line(const char *buf, size_t len, size_t pos, span *line, size_t *next)
{
    size_t e = pos;
    if (pos >= len) return 0;
    while (e < len && buf[e] != '\n') e++;
    line->p = buf + pos;
    line->n = e - pos;
    if (line->n && line->p[line->n - 1] == '\r') line->n--;
    *next = e < len ? e + 1 : e;
    return 1;
}

/* "[name]" line -> name; returns 0 if the line is no section header. */
static int header(span line, span *name)
{
    span t = trim(line.p, line.n);
    const char *close;
    if (!t.n || t.p[0] != '[') return 0;
    close = memchr(t.p, ']', t.n);
    if (!close) close = t.p + t.n;
    *name = trim(t.p + 1, (size_t)(close - t.p - 1));
    return 1;
}

/* "key = value" line -> key, value; returns 0 for blanks, comments, no '='. */
static int entry(span line, span *key, span *val)
{
    span t = trim(line.p, line.n);
    const char *eq;
    if (!t.n || t.p[0] == ';') return 0;
    eq = memchr(t.p, '=', t.n);
    if (!eq) return 0;
    *key = trim(t.p, (size_t)(eq - t.p));
    *val = trim(eq + 1, (size_t)(t.p + t.n - eq - 1));
    return 1;
}

static size_t skip_bom(const char *buf, size_t len)
{
    return (len >= 3 && memcmp(buf, "\xEF\xBB\xBF", 3) == 0) ? 3 : 0;
}

/* Offset of the first line after the header of `section`, or (size_t)-1. */
static size_t find_section(const char *buf, size_t len, const char *section, size_t *hdr)
{
    size_t pos = skip_bom(buf, len), next;
    span line, name;
    while (next_line(buf, len, pos, &line, &next)) {
        if (header(line, &name) && same(name, section)) {
            if (hdr) *hdr = pos;
            return next;
        }
        pos = next;
    }
    return (size_t)-1;
}

/* Copy one string into buf of size bytes: at most size-1 bytes (not cutting a
   UTF-8 character) plus NUL. Returns the bytes copied. */
static int copy_value(char *buf, int size, const char *s, size_t n)
{
    if (n > (size_t)size - 1) {
        n = (size_t)size - 1;
        while (n && ((unsigned char)s[n] & 0xC0) == 0x80) n--;
    }
    memcpy(buf, s, n);
    buf[n] = 0;
    return (int)n;
}

/* Growing list of NUL-separated strings. */
typedef struct { char *p; size_t n, cap; } list;

static void add(list *l, const char *a, size_t an, const char *b, size_t bn, int eq)
{
    size_t need = l->n + an + bn + 2;
    if (need > l->cap) {
        char *np = realloc(l->p, need * 2);
        if (!np) return;
        l->p = np; l->cap = need * 2;
    }
    memcpy(l->p + l->n, a, an); l->n += an;
    if (eq) l->p[l->n++] = '=';
    memcpy(l->p + l->n, b, bn); l->n += bn;
    l->p[l->n++] = 0;
}

/* Copy "a\0b\0" plus the final NUL into buf; when it does not fit, cut it and
   end with two NULs, returning size-2, as Windows does. Returns the length
   without the final NUL. */
static int copy_list(char *buf, int size, list *l)
{
    int r;
    if (size < 2) { if (size == 1) buf[0] = 0; free(l->p); return 0; }
    if (l->n + 1 <= (size_t)size) {
        if (l->n) memcpy(buf, l->p, l->n);
        buf[l->n] = 0;
        if (!l->n) buf[1] = 0;
        r = (int)l->n;
    } else {
        size_t n = (size_t)size - 2;
        while (n && ((unsigned char)l->p[n] & 0xC0) == 0x80) n--;   /* whole UTF-8 chars */
        memcpy(buf, l->p, n);
        memset(buf + n, 0, (size_t)size - n);
        r = size - 2;
    }
    free(l->p);
    return r;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *buf, int size, const char *file)
{
    size_t len = 0, pos, next;
    char *text;
    span line, name, k, v;
    list l = { NULL, 0, 0 };
    int r;

    if (!buf || size <= 0) return 0;
    text = file ? load(file, &len) : NULL;

    if (!section || !key) {            /* list of section names or key names */
        if (text) {
            pos = section ? find_section(text, len, section, NULL) : skip_bom(text, len);
            while (pos != (size_t)-1 && next_line(text, len, pos, &line, &next)) {
                if (header(line, &name)) {
                    if (section) break;
                    add(&l, name.p, name.n, "", 0, 0);
                } else if (section && entry(line, &k, &v)) {
                    add(&l, k.p, k.n, "", 0, 0);
                }
                pos = next;
            }
        }
        free(text);
        return copy_list(buf, size, &l);
    }

    if (text && (pos = find_section(text, len, section, NULL)) != (size_t)-1) {
        while (next_line(text, len, pos, &line, &next) && !header(line, &name)) {
            if (entry(line, &k, &v) && same(k, key)) {
                /* one pair of matching quotes around the value is dropped */
                if (v.n >= 2 && (v.p[0] == '"' || v.p[0] == '\'') && v.p[v.n - 1] == v.p[0]) {
                    v.p++; v.n -= 2;
                }
                r = copy_value(buf, size, v.p, v.n);
                free(text);
                return r;
            }
            pos = next;
        }
    }
    free(text);
    if (!def) def = "";                /* Windows drops trailing blanks of the default */
    len = strlen(def);
    while (len && blank(def[len - 1])) len--;
    return copy_value(buf, size, def, len);
}

int GetPrivateProfileString(const char *section, const char *key, const char *def,
                            char *buf, int size, const char *file)
{
    return GetPrivateProfileStringA(section, key, def, buf, size, file);
}

/* key=value\0key=value\0\0 for every line of the section (comments too, as
   they stand; blank lines left out). */
int GetPrivateProfileSectionA(const char *section, char *buf, int size, const char *file)
{
    size_t len = 0, pos, next;
    char *text;
    span line, name, k, v, t;
    list l = { NULL, 0, 0 };

    if (!buf || size <= 0) return 0;
    text = (file && section) ? load(file, &len) : NULL;
    if (text && (pos = find_section(text, len, section, NULL)) != (size_t)-1) {
        while (next_line(text, len, pos, &line, &next) && !header(line, &name)) {
            if (entry(line, &k, &v)) add(&l, k.p, k.n, v.p, v.n, 1);
            else if ((t = trim(line.p, line.n)).n) add(&l, t.p, t.n, "", 0, 0);
            pos = next;
        }
    }
    free(text);
    return copy_list(buf, size, &l);
}

/* Creates the file, section or key, or replaces the value, keeping every other
   line. A NULL key removes the section, a NULL value removes the key.
   Nonzero on success, 0 on failure. */
long WritePrivateProfileStringA(const char *section, const char *key, const char *value,
                                const char *file)
{
    size_t len = 0, pos, next, cut_from, cut_to, hdr = 0, last_end;
    char *text, *fp, *ins = NULL;
    const char *eol;
    span line, name, k, v;
    FILE *f;
    int ok, need_eol;

    if (!section || !file) return 0;
    text = load(file, &len);
    if (!text) { text = calloc(1, 1); len = 0; if (!text) return 0; }
    eol = (len && !strstr(text, "\r\n") && strchr(text, '\n')) ? "\n" : "\r\n";
    need_eol = len && text[len - 1] != '\n';

    pos = find_section(text, len, section, &hdr);
    cut_from = cut_to = len;           /* default: append at the end */

    if (pos == (size_t)-1) {
        if (!key || !value) { free(text); return 1; }     /* nothing to remove */
        ins = malloc(strlen(section) + strlen(key) + strlen(value) + 16);
        if (ins) sprintf(ins, "%s[%s]%s%s=%s%s", need_eol ? eol : "", section, eol, key, value, eol);
    } else {
        /* walk the section: find the key, the end of the last non-blank line */
        size_t key_from = (size_t)-1, key_to = 0;
        last_end = pos;
        while (next_line(text, len, pos, &line, &next) && !header(line, &name)) {
            if (key && key_from == (size_t)-1 && entry(line, &k, &v) && same(k, key)) {
                key_from = pos; key_to = next;
            }
            if (trim(line.p, line.n).n) last_end = next;
            pos = next;
        }
        if (!key) {                    /* remove the whole section */
            cut_from = hdr; cut_to = pos;
        } else if (key_from != (size_t)-1) {
            cut_from = key_from; cut_to = key_to;
            if (value) {
                int end_ok = key_to > key_from && text[key_to - 1] == '\n';
                ins = malloc(strlen(key) + strlen(value) + 4);
                if (ins) sprintf(ins, "%s=%s%s", key, value, end_ok ? eol : "");
            }
        } else if (!value) {
            free(text); return 1;      /* key already absent */
        } else {
            cut_from = cut_to = last_end;
            need_eol = last_end == len && need_eol;
            ins = malloc(strlen(key) + strlen(value) + 8);
            if (ins) sprintf(ins, "%s%s=%s%s", need_eol ? eol : "", key, value, eol);
        }
        if (key && value && !ins) { free(text); return 0; }
    }
    if (pos == (size_t)-1 && !ins) { free(text); return 0; }

    fp = fix_path(file);
    f = fp ? fopen(fp, "wb") : NULL;
    free(fp);
    ok = f != NULL;
    if (f) {
        ok = fwrite(text, 1, cut_from, f) == cut_from;
        if (ins) ok = ok && fputs(ins, f) >= 0;
        ok = ok && fwrite(text + cut_to, 1, len - cut_to, f) == len - cut_to;
        ok = (fclose(f) == 0) && ok;
    }
    free(ins);
    free(text);
    return ok ? 1 : 0;
}

long WritePrivateProfileString(const char *section, const char *key, const char *value,
                               const char *file)
{
    return WritePrivateProfileStringA(section, key, value, file);
}
