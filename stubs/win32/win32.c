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
 * INI calls (GetPrivateProfileString, WritePrivateProfileString, which
 * ClsIniUtil calls) really read and write the file. Strings are byte
 * strings (Mono hands them over as UTF-8). Section and key names compare
 * case-insensitively (ASCII), blanks around names and values are trimmed,
 * lines starting with ';' are comments, '\' in a path is '/'.
 * A path with no folder is taken from the working folder (Windows would use
 * its own Windows folder). New files get CRLF lines, as Windows writes them;
 * an existing file keeps its own line ends.
 */
#include <ctype.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

/* ---- user32 / kernel32 stand-ins: no-ops reporting success ---- */

int AnimateWindow(void *hwnd, int time, int flags) { return 1; }
int ReleaseCapture(void) { return 1; }
intptr_t SendMessage(void *hwnd, int msg, intptr_t wparam, intptr_t lparam) { return 1; }
int SetProcessWorkingSetSize(void *process, intptr_t min, intptr_t max) { return 1; }
void *GetCurrentProcess(void) { return (void *)(intptr_t)-1; }

/* ---- INI files ---- */

typedef struct { const char *p; int n; } span;

static char *fix_path(char *path, const char *file)
{
    char *c;
    snprintf(path, 4096, "%s", file);
    for (c = path; *c; c++) if (*c == '\\') *c = '/';
    return path;
}

/* The whole file as a string; NULL when it cannot be read. */
static char *load(const char *file)
{
    char path[4096], *text;
    long n;
    FILE *f = fopen(fix_path(path, file), "rb");
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    n = ftell(f);
    rewind(f);
    text = calloc(n + 1, 1);
    n = fread(text, 1, n, f);
    fclose(f);
    return text;
}

static span trim(const char *p, const char *e)
{
    span s;
    while (p < e && isspace((unsigned char)*p)) p++;
    while (e > p && isspace((unsigned char)e[-1])) e--;
    s.p = p; s.n = (int)(e - p);
    return s;
}

static int same(span a, const char *b)
{
    return a.n == (int)strlen(b) && strncasecmp(a.p, b, a.n) == 0;
}

/* The start of the line after the one at p: past its '\n', or end. */
static const char *next_line(const char *p, const char *end)
{
    const char *e = memchr(p, '\n', end - p);
    return e ? e + 1 : end;
}

/* The first line after the header of `section`, or NULL; *end is where the section ends
   (the next header or the end of the text). */
static const char *find_section(const char *text, const char *section, const char **end)
{
    const char *p, *e, *close, *start = NULL, *stop = text + strlen(text);
    span t;
    for (p = text; p < stop; p = e) {
        e = next_line(p, stop);
        t = trim(p, e);
        if (t.n && t.p[0] == '[') {
            if (start) break;
            close = memchr(t.p, ']', t.n);
            if (close && same(trim(t.p + 1, close), section)) start = e;
        }
    }
    *end = p;
    return start;
}

/* The line of `key` between p and end, or NULL; *value is its value, *next the next line. */
static const char *find_key(const char *p, const char *end, const char *key, span *value, const char **next)
{
    const char *e, *eq;
    for (; p < end; p = e) {
        e = next_line(p, end);
        eq = memchr(p, '=', e - p);
        if (eq && same(trim(p, eq), key)) {
            *value = trim(eq + 1, e);
            *next = e;
            return p;
        }
    }
    return NULL;
}

int GetPrivateProfileString(const char *section, const char *key, const char *def,
                            char *buf, int size, const char *file)
{
    char *text = load(file);
    const char *start, *end, *next;
    span v;
    int n;

    v.p = def ? def : "";
    v.n = (int)strlen(v.p);
    if (text && (start = find_section(text, section, &end))) find_key(start, end, key, &v, &next);
    n = v.n < size ? v.n : size - 1;
    while (n < v.n && n && ((unsigned char)v.p[n] & 0xC0) == 0x80) n--;   /* whole UTF-8 characters */
    memcpy(buf, v.p, n);
    buf[n] = 0;
    free(text);
    return n;
}

/* Creates the file, section or key, or replaces the key's line, keeping every other line.
   Nonzero on success. */
long WritePrivateProfileString(const char *section, const char *key, const char *value,
                               const char *file)
{
    char *text = load(file), path[4096];
    const char *start, *end, *line, *at, *rest;
    span v;
    FILE *f;
    long ok = 0;

    if (!text) text = calloc(1, 1);
    start = find_section(text, section, &end);
    at = rest = start ? end : text + strlen(text);   /* a new line goes at the section's or file's end */
    if (start && (line = find_key(start, end, key, &v, &rest))) at = line;   /* or replaces the key's */
    f = fopen(fix_path(path, file), "wb");
    if (f) {
        fwrite(text, 1, at - text, f);
        if (at > text && at[-1] != '\n') fputs("\r\n", f);
        if (!start) fprintf(f, "[%s]\r\n", section);
        fprintf(f, "%s=%s\r\n", key, value);
        fputs(rest, f);
        ok = fclose(f) == 0;
    }
    free(text);
    return ok;
}
