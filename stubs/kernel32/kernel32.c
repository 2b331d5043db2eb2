/* Stand-in for Windows kernel32: the functions the project declares from it
 * (GetPrivateProfileStringA, WritePrivateProfileStringA, LoadLibrary, GetProcAddress,
 * FreeLibrary, GetLastError), for Mono on Linux, built as libkernel32.so.
 * Paths written with '\' are turned into '/'. Module handles come from a small table and
 * procedure addresses must fit in 31 bits, since the callers narrow both to a 32-bit int. */
#include <dlfcn.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

#define ERROR_FILE_NOT_FOUND 2
#define ERROR_INVALID_HANDLE 6
#define ERROR_MOD_NOT_FOUND 126
#define ERROR_PROC_NOT_FOUND 127
#define ERROR_INVALID_ADDRESS 487

static __thread unsigned int last_error;

unsigned long long GetLastError(void) { return last_error; }

static char *unix_path(const char *p)
{
    char *s = strdup(p), *c;
    for (c = s; *c; c++)
        if (*c == '\\') *c = '/';
    return s;
}

/* ---- INI files ---- */

/* Reads the whole file; NULL when it cannot be read. */
static char *read_file(const char *name, size_t *len)
{
    char *path = unix_path(name), *buf = NULL;
    FILE *f = fopen(path, "rb");
    free(path);
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    long n = ftell(f);
    fseek(f, 0, SEEK_SET);
    buf = malloc(n + 1);
    *len = fread(buf, 1, n, f);
    buf[*len] = 0;
    fclose(f);
    return buf;
}

/* Trims blanks in place and returns the start. */
static char *trim(char *s)
{
    char *e = s + strlen(s);
    while (*s && isspace((unsigned char)*s)) s++;
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

/* One parsed line: a section header, a key=value pair, or anything else. */
struct line { char *sect, *key, *val; };

static struct line parse_line(char *text)
{
    struct line l = {0};
    char *t = trim(text), *e;
    if (*t == '[' && (e = strchr(t, ']'))) {
        *e = 0;
        l.sect = trim(t + 1);
    } else if (*t && *t != ';' && (e = strchr(t, '='))) {
        *e = 0;
        l.key = trim(t);
        l.val = trim(e + 1);
    } else if (*t && *t != ';') {
        l.key = t; /* a key with no '=' */
    }
    return l;
}

/* Appends a name and its NUL to a double-NUL list; returns 0 once the buffer is full. */
static int add_name(char *buf, unsigned size, unsigned *pos, const char *name)
{
    size_t n = strlen(name);
    if (*pos + n + 2 > size) {
        size_t room = size - 2 - *pos;
        memcpy(buf + *pos, name, room);
        buf[size - 2] = buf[size - 1] = 0;
        *pos = size - 2;
        return 0;
    }
    memcpy(buf + *pos, name, n + 1);
    *pos += n + 1;
    return 1;
}

static unsigned copy_out(char *buf, unsigned size, const char *s)
{
    size_t n = strlen(s);
    if (n > size - 1) n = size - 1;
    memcpy(buf, s, n);
    buf[n] = 0;
    return n;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *deflt,
                             char *buf, int nsize, const char *file)
{
    unsigned size = nsize, pos = 0;
    size_t len;
    if (!buf || nsize <= 0) return 0;
    char *text = read_file(file, &len), *line, *next;
    int in = 0, full = 0;
    last_error = 0;
    buf[0] = 0;
    if (!text) last_error = ERROR_FILE_NOT_FOUND;
    for (line = text; line && *line && !full; line = next) {
        next = line + strcspn(line, "\n");
        if (*next) *next++ = 0;
        struct line l = parse_line(line);
        if (l.sect) {
            in = section && !strcasecmp(l.sect, section);
            if (!section) full = !add_name(buf, size, &pos, l.sect);
        } else if (in && l.key && !key) {
            full = !add_name(buf, size, &pos, l.key);
        } else if (in && l.key && l.val && !strcasecmp(l.key, key)) {
            size_t n = strlen(l.val);
            if (n >= 2 && (l.val[0] == '"' || l.val[0] == '\'') && l.val[n - 1] == l.val[0]) {
                l.val[n - 1] = 0;
                l.val++;
            }
            pos = copy_out(buf, size, l.val);
            free(text);
            return pos;
        }
    }
    free(text);
    if (!section || !key) { /* a list: names each NUL-terminated, one more NUL at the end */
        if (full) return size - 2;
        if (pos < size) buf[pos] = 0;
        return pos;
    }
    char *d = trim(strdup(deflt ? deflt : ""));
    pos = copy_out(buf, size, d);
    free(d);
    return pos;
}

/* Creates the file, section and key, or replaces the value; a null key removes the section,
 * a null value removes the key. A new key goes after the section's last line that is not blank. */
int WritePrivateProfileStringA(const char *section, const char *key, const char *value,
                               const char *file)
{
    size_t len = 0, rl, held = 0;
    if (!section) return 0;
    char *text = read_file(file, &len), *line, *next, *res, *blank = NULL;
    FILE *out = open_memstream(&res, &rl);
    int in = 0, seen = 0, done = !key || !value, endnl = 1;
    for (line = text; line && *line; line = next) {
        next = line + strcspn(line, "\n");
        if (*next) next++;
        char *copy = strndup(line, next - line);
        struct line l = parse_line(copy);
        int drop = 0, empty = strspn(line, " \t\r") >= (size_t)(next - line - (next[-1] == '\n'));
        if (l.sect) {
            if (in && !done) { fprintf(out, "%s=%s\r\n", key, value); done = 1; }
            in = !strcasecmp(l.sect, section);
            seen |= in;
        } else if (in && key && l.key && !strcasecmp(l.key, key)) {
            if (blank) fwrite(blank, 1, held, out);
            blank = NULL;
            if (value && !done) fprintf(out, "%s=%s\r\n", key, value);
            done = drop = 1;
        }
        free(copy);
        if (drop || (in && !key)) continue;
        if (in && empty) {
            if (!blank) blank = line; /* blank lines wait until something follows them */
            held = next - blank;
            continue;
        }
        if (blank) fwrite(blank, 1, held, out);
        blank = NULL;
        fwrite(line, 1, next - line, out);
        endnl = next[-1] == '\n';
    }
    if (in && !done) { fprintf(out, "%s=%s\r\n", key, value); done = 1; }
    if (blank) fwrite(blank, 1, held, out);
    if (!seen && !done) fprintf(out, "%s[%s]\r\n%s=%s\r\n", endnl ? "" : "\r\n", section, key, value);
    fclose(out);
    free(text);
    char *path = unix_path(file);
    FILE *f = fopen(path, "wb");
    free(path);
    if (f) { fwrite(res, 1, rl, f); fclose(f); }
    free(res);
    if (!f) last_error = ERROR_FILE_NOT_FOUND;
    return f != NULL;
}

/* ---- modules ---- */

static struct { void *dl; int refs; } modules[64];

int LoadLibraryA(const char *name)
{
    char *path = unix_path(name);
    void *dl = dlopen(path, RTLD_NOW | RTLD_LOCAL);
    int i, freeslot = -1;
    free(path);
    if (!dl) { last_error = ERROR_MOD_NOT_FOUND; return 0; }
    for (i = 0; i < 64; i++) {
        if (modules[i].dl == dl) { modules[i].refs++; return i + 1; }
        if (!modules[i].dl && freeslot < 0) freeslot = i;
    }
    if (freeslot < 0) { dlclose(dl); last_error = ERROR_MOD_NOT_FOUND; return 0; }
    modules[freeslot].dl = dl;
    modules[freeslot].refs = 1;
    return freeslot + 1;
}

int LoadLibrary(const char *name) { return LoadLibraryA(name); }

int GetProcAddress(int handle, const char *name)
{
    if (handle < 1 || handle > 64 || !modules[handle - 1].dl) {
        last_error = ERROR_INVALID_HANDLE;
        return 0;
    }
    void *p = dlsym(modules[handle - 1].dl, name);
    if (!p) { last_error = ERROR_PROC_NOT_FOUND; return 0; }
    if ((uintptr_t)p > 0x7fffffff) { last_error = ERROR_INVALID_ADDRESS; return 0; }
    return (int)(uintptr_t)p;
}

int FreeLibrary(int handle)
{
    if (handle < 1 || handle > 64 || !modules[handle - 1].dl) {
        last_error = ERROR_INVALID_HANDLE;
        return 0;
    }
    dlclose(modules[handle - 1].dl);
    if (--modules[handle - 1].refs == 0) modules[handle - 1].dl = NULL;
    return 1;
}
