/* Stand-in for kernel32, a Windows DLL that can't be had here: the two INI functions that
 * ModuAPI declares, under the names it binds (GetPrivateProfileStringA,
 * WritePrivateProfileStringA, ANSI strings), doing the real work on INI files. Built by
 * tests/run into libkernel32.so, which Mono loads for Lib "kernel32" from LD_LIBRARY_PATH.
 * Windows paths with backslashes are mapped to this machine's. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

static void local_path(const char *win, char *path, size_t size)
{
    size_t i;
    for (i = 0; win[i] && i < size - 1; i++)
        path[i] = win[i] == '\\' ? '/' : win[i];
    path[i] = 0;
}

/* The whole file as a NUL-terminated string, or NULL when it can't be read. */
static char *load(const char *path)
{
    FILE *f = fopen(path, "rb");
    char *text;
    long size;
    if (!f)
        return NULL;
    fseek(f, 0, SEEK_END);
    size = ftell(f);
    rewind(f);
    text = malloc(size + 1);
    size = (long)fread(text, 1, size, f);
    text[size] = 0;
    fclose(f);
    return text;
}

/* Trims blanks from both ends of [*start, *end). */
static void trim(char **start, char **end)
{
    while (*start < *end && isspace((unsigned char)**start))
        (*start)++;
    while (*end > *start && isspace((unsigned char)(*end)[-1]))
        (*end)--;
}

static int same(const char *name, const char *start, const char *end)
{
    return strlen(name) == (size_t)(end - start) && strncasecmp(name, start, end - start) == 0;
}

/* Splits the next line off *text; returns 0 at the end. For a "[name]" line *kind is '[' and
 * name is the section's; for a "key=value" line *kind is '=' with name and value; else 0. */
static int next_line(char **text, char **line, char **line_end, int *kind,
                     char **name, char **name_end, char **value, char **value_end)
{
    char *s = *text, *e, *eq;
    if (!*s)
        return 0;
    e = s + strcspn(s, "\n");
    *line = s;
    *line_end = *e ? e + 1 : e;
    *text = *line_end;
    *name = s;
    *name_end = e;
    trim(name, name_end);
    *kind = 0;
    if (*name < *name_end && **name == '[' && (*name_end)[-1] == ']') {
        *kind = '[';
        (*name)++;
        (*name_end)--;
        trim(name, name_end);
    } else if ((eq = memchr(*name, '=', *name_end - *name)) != NULL) {
        *kind = '=';
        *value = eq + 1;
        *value_end = *name_end;
        *name_end = eq;
        trim(name, name_end);
        trim(value, value_end);
    }
    return 1;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *buf, int size, const char *file)
{
    char path[4096], *text, *rest, *line, *line_end, *name, *name_end, *value, *value_end;
    const char *found = def ? def : "";
    size_t len;
    int kind, in_section = 0;
    local_path(file, path, sizeof path);
    text = load(path);
    rest = text;
    while (rest && next_line(&rest, &line, &line_end, &kind, &name, &name_end, &value, &value_end)) {
        if (kind == '[')
            in_section = same(section, name, name_end);
        else if (kind == '=' && in_section && key && same(key, name, name_end)) {
            *value_end = 0;
            found = value;
            break;
        }
    }
    len = size > 0 ? strlen(found) : 0;
    if (size > 0 && len > (size_t)size - 1)
        len = size - 1;
    memcpy(buf, found, len);
    if (size > 0)
        buf[len] = 0;
    free(text);
    return (int)len;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value,
                               const char *file)
{
    char path[4096], *text, *rest, *line, *line_end, *name, *name_end, *val, *val_end;
    char *blank = NULL, *blank_end = NULL;
    int kind, in_section = 0, found_section = 0, done = 0;
    FILE *out;
    local_path(file, path, sizeof path);
    text = load(path);
    rest = text;
    out = fopen(path, "wb");
    if (!out) {
        free(text);
        return 0;
    }
    while (rest && next_line(&rest, &line, &line_end, &kind, &name, &name_end, &val, &val_end)) {
        if (kind == '[') {
            /* The matched section ends: its new key goes after its last line, before blanks. */
            if (in_section && key && value && !done) {
                fprintf(out, "%s=%s\n", key, value);
                done = 1;
            }
            in_section = same(section, name, name_end);
            found_section |= in_section;
        }
        if (in_section && !key)
            continue;
        if (in_section && kind == 0 && name == name_end) {
            if (!blank)
                blank = line;
            blank_end = line_end;
            continue;
        }
        if (blank) {
            fwrite(blank, 1, blank_end - blank, out);
            blank = NULL;
        }
        if (in_section && kind == '=' && same(key, name, name_end)) {
            if (value && !done)
                fprintf(out, "%s=%s\n", key, value);
            done = 1;
            continue;
        }
        fwrite(line, 1, line_end - line, out);
        if (*line_end == 0 && line_end[-1] != '\n')
            fputc('\n', out);
    }
    if (key && value && !done) {
        if (!found_section)
            fprintf(out, "[%s]\n", section);
        fprintf(out, "%s=%s\n", key, value);
    }
    if (blank)
        fwrite(blank, 1, blank_end - blank, out);
    fclose(out);
    free(text);
    return 1;
}
