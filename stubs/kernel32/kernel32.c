/* Stand-in for kernel32's ANSI profile (INI file) functions and GetLastError, for Mono on Linux.
 * Loaded through LD_PRELOAD (for "kernel32.dll") and as libkernel32.so (for "kernel32").
 * Backslashes in file names are path separators; section and key names match without regard
 * to case; lines end in CR LF when written. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

#define ERROR_FILE_NOT_FOUND 2

static int last_error = 0;

int GetLastError(void) { return last_error; }

static char *unix_path(const char *name)
{
    char *p = strdup(name), *c;
    for (c = p; *c; c++) if (*c == '\\') *c = '/';
    return p;
}

/* Reads the whole file; NULL (and ERROR_FILE_NOT_FOUND) when it can't be opened. */
static char *read_file(const char *name)
{
    char *path = unix_path(name), *text = NULL;
    FILE *f = fopen(path, "rb");
    free(path);
    if (!f) { last_error = ERROR_FILE_NOT_FOUND; return NULL; }
    fseek(f, 0, SEEK_END);
    long n = ftell(f);
    fseek(f, 0, SEEK_SET);
    text = malloc(n + 1);
    n = (long)fread(text, 1, n, f);
    text[n] = 0;
    fclose(f);
    last_error = 0;
    return text;
}

static char *trim(char *s)
{
    char *e;
    while (*s == ' ' || *s == '\t') s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

/* Calls found() with each line of the section in order, with NULL for the section's header;
 * line is the trimmed text and start/end bound the raw line in the file. */
typedef int (*line_fn)(void *ctx, char *line, char *start, char *end);

static int in_section(char *line, const char *section)
{
    char *e;
    if (line[0] != '[' || !(e = strchr(line, ']'))) return -1;
    *e = 0;
    int same = strcasecmp(trim(line + 1), section) == 0;
    *e = ']';
    return same;
}

static void each_line(char *text, const char *section, line_fn found, void *ctx)
{
    int inside = 0;
    char *start = text;
    while (*start) {
        char *end = strchr(start, '\n');
        if (!end) end = start + strlen(start); else end++;
        size_t len = end - start;
        char *copy = malloc(len + 1);
        memcpy(copy, start, len);
        copy[len] = 0;
        char *line = trim(copy);
        int header = in_section(line, section);
        if (header >= 0) {
            inside = header;
            if (inside && found(ctx, NULL, start, end)) { free(copy); return; }
        } else if (inside && *line && *line != ';') {
            if (found(ctx, line, start, end)) { free(copy); return; }
        }
        free(copy);
        start = end;
    }
}

/* The value of key in section, or NULL. */
struct lookup { const char *key; char *value; };

static int match_key(void *ctx, char *line, char *start, char *end)
{
    struct lookup *l = ctx;
    char *eq;
    if (!line || !(eq = strchr(line, '='))) return 0;
    *eq = 0;
    if (strcasecmp(trim(line), l->key) == 0) { l->value = strdup(trim(eq + 1)); return 1; }
    return 0;
}

static char *find_value(const char *section, const char *key, const char *file)
{
    struct lookup l = { key, NULL };
    char *text = read_file(file);
    if (!text) return NULL;
    each_line(text, section, match_key, &l);
    free(text);
    return l.value;
}

unsigned int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                                      char *ret, unsigned int size, const char *file)
{
    char *value = find_value(section, key, file);
    const char *src = value ? value : (def ? def : "");
    unsigned int n = 0;
    if (size == 0) { free(value); return 0; }
    while (src[n] && n < size - 1) { ret[n] = src[n]; n++; }
    ret[n] = 0;
    free(value);
    return n;
}

int GetPrivateProfileIntA(const char *section, const char *key, int def, const char *file)
{
    char *value = find_value(section, key, file);
    int n = def;
    if (value) { n = (int)strtol(value, NULL, 10); free(value); }
    return n;
}

/* Each key=value line of the section, each ending in a null, and one more null after the last. */
struct listing { char *ret; unsigned int size, used; };

static int add_line(void *ctx, char *line, char *start, char *end)
{
    struct listing *l = ctx;
    if (!line) return 0;
    char *eq = strchr(line, '=');
    char entry[4096];
    if (eq) { *eq = 0; snprintf(entry, sizeof entry, "%s=%s", trim(line), trim(eq + 1)); }
    else snprintf(entry, sizeof entry, "%s", line);
    size_t len = strlen(entry);
    if (l->used + len + 2 > l->size) return 1;
    memcpy(l->ret + l->used, entry, len + 1);
    l->used += len + 1;
    return 0;
}

unsigned int GetPrivateProfileSectionA(const char *section, char *ret, unsigned int size, const char *file)
{
    struct listing l = { ret, size, 0 };
    if (size < 2) return 0;
    char *text = read_file(file);
    if (text) { each_line(text, section, add_line, &l); free(text); }
    ret[l.used] = 0;
    if (l.used == 0) ret[1] = 0;
    return l.used;
}

/* Where a write goes: the section's header line, the whole key line, the section's end. */
struct place { const char *key; int seen; char *header_start, *key_start, *key_end, *section_end, *key_name; };

static int locate(void *ctx, char *line, char *start, char *end)
{
    struct place *p = ctx;
    char *eq;
    if (!line) {
        if (p->seen) return 1;
        p->seen = 1;
        p->header_start = start;
        p->section_end = end;
        return 0;
    }
    p->section_end = end;
    if (p->key && (eq = strchr(line, '='))) {
        *eq = 0;
        if (strcasecmp(trim(line), p->key) == 0) {
            p->key_start = start;
            p->key_end = end;
            p->key_name = strdup(trim(line));
            return 1;
        }
    }
    return 0;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value, const char *file)
{
    if (!section && !key && !value) return 0;  /* only flushes: nothing is cached here */
    char *text = read_file(file);
    if (!text) text = strdup("");
    struct place p = { key, 0, NULL, NULL, NULL, NULL, NULL };
    each_line(text, section, locate, &p);

    char *path = unix_path(file);
    FILE *f = fopen(path, "wb");
    free(path);
    if (!f) { free(text); last_error = ERROR_FILE_NOT_FOUND; return 0; }
    if (!p.seen) {
        /* a new section at the end, after a line break if the file lacks one */
        size_t n = strlen(text);
        fputs(text, f);
        if (key && value) {
            if (n && text[n - 1] != '\n') fputs("\r\n", f);
            fprintf(f, "[%s]\r\n%s=%s\r\n", section, key, value);
        }
    } else if (!key) {
        /* a null key deletes the section */
        fwrite(text, 1, p.header_start - text, f);
        fputs(p.section_end, f);
    } else if (p.key_start) {
        /* replace the value, keeping the key's own spelling, or delete the line for a null value */
        fwrite(text, 1, p.key_start - text, f);
        if (value) fprintf(f, "%s=%s\r\n", p.key_name, value);
        fputs(p.key_end, f);
        free(p.key_name);
    } else {
        /* a new key at the end of the section */
        char *at = p.section_end;
        fwrite(text, 1, at - text, f);
        if (value) {
            if (at > text && at[-1] != '\n') fputs("\r\n", f);
            fprintf(f, "%s=%s\r\n", key, value);
        }
        fputs(at, f);
    }
    fclose(f);
    free(text);
    last_error = 0;
    return 1;
}
