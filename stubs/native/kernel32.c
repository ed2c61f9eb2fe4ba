/* Stand-in for the Windows kernel32 profile (INI file) calls GetPrivateProfileStringW and WritePrivateProfileStringW. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

/* Mono hands the strings of a VB "Declare Unicode" over as UTF-8 (char*); a path keeps its Windows backslashes. */
static char *unix_path(const char *p)
{
    char *s = strdup(p), *c;
    for (c = s; *c; c++)
        if (*c == '\\') *c = '/';
    return s;
}

static char *trim(char *s)
{
    char *e = s + strlen(s);
    while (isspace((unsigned char)*s)) s++;
    while (e > s && isspace((unsigned char)e[-1])) e--;
    *e = 0;
    return s;
}

static char *read_file(const char *path)
{
    FILE *f = fopen(path, "rb");
    long n;
    char *buf;
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    n = ftell(f);
    rewind(f);
    buf = malloc(n + 1);
    buf[fread(buf, 1, n, f)] = 0;
    fclose(f);
    return buf;
}

/* Next line of the text (blank lines kept, "\r\n" or "\n"); NULL at the end. */
static char *next_line(char **p)
{
    char *line = strsep(p, "\n"), *cr;
    if (!line || (!*p && !*line)) return NULL;
    if ((cr = strchr(line, '\r'))) *cr = 0;
    return line;
}

/* Finds "key=value" under "[section]" (both case-insensitive); copies the trimmed value into out. */
static int find_value(char *text, const char *section, const char *key, char *out, size_t size)
{
    int in_section = 0;
    char *line;
    while ((line = next_line(&text))) {
        char *t = trim(line), *eq;
        if (*t == '[') {
            char *end = strchr(t, ']');
            if (end) *end = 0;
            in_section = strcasecmp(trim(t + 1), section) == 0;
        } else if (in_section && (eq = strchr(t, '='))) {
            char *v;
            size_t n;
            *eq = 0;
            if (strcasecmp(trim(t), key)) continue;
            v = trim(eq + 1);
            n = strlen(v);
            if (n >= 2 && (v[0] == '"' || v[0] == '\'') && v[n - 1] == v[0]) {
                v[n - 1] = 0;
                v++;
            }
            snprintf(out, size, "%s", v);
            return 1;
        }
    }
    return 0;
}

int GetPrivateProfileStringW(const char *app, const char *key, const char *def, char *ret, int size, const char *file)
{
    char *path = unix_path(file), *text = read_file(path), *found = NULL;
    const char *value = def ? def : "";
    int n, chars = 0;
    free(path);
    if (size <= 0) {
        free(text);
        return 0;
    }
    if (text) {
        found = malloc(strlen(text) + 1);
        if (find_value(text, app, key, found, strlen(text) + 1)) value = found;
    }
    /* size counts characters; the buffer Mono passes holds as many bytes, so copy at most size - 1 bytes, whole UTF-8 characters only */
    n = strlen(value);
    if (value == def) while (n > 0 && value[n - 1] == ' ') n--;
    if (n > size - 1) {
        n = size - 1;
        while (n > 0 && ((unsigned char)value[n] & 0xC0) == 0x80) n--;
    }
    memcpy(ret, value, n);
    ret[n] = 0;
    /* the return value counts characters, not bytes */
    for (int i = 0; i < n; i++)
        if (((unsigned char)ret[i] & 0xC0) != 0x80) chars++;
    free(found);
    free(text);
    return chars;
}

/* Sets the key in the section, adding either where missing; creates the file. Mono refuses Nothing for these
   strings, so the deleting forms (NULL key or string) never arrive. */
int WritePrivateProfileStringW(const char *app, const char *key, const char *str, const char *file)
{
    char *path = unix_path(file), *text = read_file(path), *rest = text, *line;
    int in_section = 0, section_seen = 0, done = 0;
    FILE *f = fopen(path, "w");
    free(path);
    if (!f) {
        free(text);
        return 0;
    }
    while (rest && (line = next_line(&rest))) {
        char *t = line, *eq, name[1024];
        while (isspace((unsigned char)*t)) t++;
        if (*t == '[') {
            char *end = strchr(t, ']');
            if (in_section && !done) {
                fprintf(f, "%s=%s\r\n", key, str);
                done = 1;
            }
            snprintf(name, sizeof name, "%.*s", (int)((end ? end : t + strlen(t)) - t - 1), t + 1);
            in_section = strcasecmp(trim(name), app) == 0;
            section_seen |= in_section;
        } else if (in_section && !done && (eq = strchr(t, '='))) {
            snprintf(name, sizeof name, "%.*s", (int)(eq - t), t);
            if (!strcasecmp(trim(name), key)) {
                fprintf(f, "%s=%s\r\n", key, str);
                done = 1;
                continue;
            }
        }
        fprintf(f, "%s\r\n", line);
    }
    if (!done) {
        if (!section_seen) fprintf(f, "[%s]\r\n", app);
        fprintf(f, "%s=%s\r\n", key, str);
    }
    fclose(f);
    free(text);
    return 1;
}
