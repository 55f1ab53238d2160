/* STAND-IN for Windows' Kernel32 INI calls, which Linux does not have: GetPrivateProfileString
   and WritePrivateProfileString, built as libKernel32.so beside the services' exes, where Mono
   finds it for their Declare ... Lib "Kernel32". Windows' meaning: sections and keys matched
   without regard to case, the default when absent, '\' in a path taken as '/', and writing
   creates the file, section or key or replaces the value. */
#define _GNU_SOURCE
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

static void unix_path(const char *in, char *out, size_t size)
{
    size_t i;
    for (i = 0; in[i] && i + 1 < size; i++)
        out[i] = in[i] == '\\' ? '/' : in[i];
    out[i] = 0;
}

/* The file's text, "" when it can't be read. */
static char *read_text(const char *path)
{
    char *text = NULL;
    size_t size = 0;
    FILE *f = fopen(path, "rb");
    FILE *m = open_memstream(&text, &size);
    if (f) {
        char buf[4096];
        size_t n;
        while ((n = fread(buf, 1, sizeof buf, f)) > 0)
            fwrite(buf, 1, n, m);
        fclose(f);
    }
    fclose(m);
    return text;
}

/* The trimmed span [*start, *end) of s between from and to. */
static void trim(const char *from, const char *to, const char **start, const char **end)
{
    while (from < to && isspace((unsigned char)*from)) from++;
    while (to > from && isspace((unsigned char)to[-1])) to--;
    *start = from;
    *end = to;
}

static int same(const char *a, const char *a_end, const char *b)
{
    size_t n = (size_t)(a_end - a);
    return strlen(b) == n && strncasecmp(a, b, n) == 0;
}

/* For a section header line: its name's span; returns 0 for any other line. */
static int section_of(const char *line, const char *eol, const char **name, const char **name_end)
{
    const char *s, *e, *close;
    trim(line, eol, &s, &e);
    if (s == e || *s != '[' || !(close = memchr(s, ']', (size_t)(e - s))))
        return 0;
    trim(s + 1, close, name, name_end);
    return 1;
}

/* For a key=value line: the key's and the value's spans; returns 0 for any other line. */
static int entry_of(const char *line, const char *eol, const char **key, const char **key_end,
                    const char **value, const char **value_end)
{
    const char *eq = memchr(line, '=', (size_t)(eol - line));
    if (!eq)
        return 0;
    trim(line, eq, key, key_end);
    trim(eq + 1, eol, value, value_end);
    return 1;
}

static const char *end_of_line(const char *p)
{
    const char *nl = strchr(p, '\n');
    return nl ? nl : p + strlen(p);
}

int GetPrivateProfileString(const char *section, const char *key, const char *deflt,
                            char *result, int size, const char *file)
{
    char path[4096];
    const char *found = NULL, *found_end = NULL, *p;
    int in_section = 0, n;
    char *text;
    if (size <= 0)
        return 0;
    if (!deflt)
        deflt = "";
    if (section && key && file) {
        unix_path(file, path, sizeof path);
        text = read_text(path);
        for (p = text; *p && !found; ) {
            const char *eol = end_of_line(p), *a, *b, *v, *w;
            if (section_of(p, eol, &a, &b))
                in_section = same(a, b, section);
            else if (in_section && entry_of(p, eol, &a, &b, &v, &w) && same(a, b, key)) {
                if (w - v >= 2 && (*v == '"' || *v == '\'') && w[-1] == *v) {
                    v++;
                    w--;
                }
                found = v;
                found_end = w;
            }
            p = *eol ? eol + 1 : eol;
        }
        if (found) {
            n = (int)(found_end - found);
            if (n > size - 1) n = size - 1;
            memcpy(result, found, (size_t)n);
            result[n] = 0;
            free(text);
            return n;
        }
        free(text);
    }
    n = (int)strlen(deflt);
    while (n > 0 && isspace((unsigned char)deflt[n - 1])) n--;
    if (n > size - 1) n = size - 1;
    memcpy(result, deflt, (size_t)n);
    result[n] = 0;
    return n;
}

int WritePrivateProfileString(const char *section, const char *key, const char *value,
                              const char *file)
{
    char path[4096];
    char *text, *out = NULL;
    size_t out_size = 0;
    const char *p;
    int in_section = 0, seen = 0, done = 0;
    FILE *m, *f;
    if (!section || !key || !file)
        return 0;
    if (!value)
        value = "";
    unix_path(file, path, sizeof path);
    text = read_text(path);
    m = open_memstream(&out, &out_size);
    for (p = text; *p; ) {
        const char *eol = end_of_line(p), *next = *eol ? eol + 1 : eol, *a, *b, *v, *w;
        if (section_of(p, eol, &a, &b)) {
            if (in_section && !done) {
                fprintf(m, "%s=%s\r\n", key, value);
                done = 1;
            }
            in_section = same(a, b, section);
            seen |= in_section;
        } else if (in_section && !done && entry_of(p, eol, &a, &b, &v, &w) && same(a, b, key)) {
            fprintf(m, "%s=%s\r\n", key, value);
            done = 1;
            p = next;
            continue;
        }
        fwrite(p, 1, (size_t)(next - p), m);
        if (!*eol && next > p)
            fputs("\r\n", m);
        p = next;
    }
    if (!done) {
        if (!seen)
            fprintf(m, "[%s]\r\n", section);
        fprintf(m, "%s=%s\r\n", key, value);
    }
    fclose(m);
    free(text);
    f = fopen(path, "wb");
    if (!f) {
        free(out);
        return 0;
    }
    fwrite(out, 1, out_size, f);
    fclose(f);
    free(out);
    return 1;
}
