/* Stand-in for kernel32's profile (INI) functions that XMLContent.IniFile declares, which Mono lacks:
   GetPrivateProfileStringA, GetPrivateProfileIntA and WritePrivateProfileStringA, doing the INI work on
   the named file. Backslashes in the file name are read as path separators. Sections and keys match in
   any case; lines read as "[section]" and "key=value". */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define MAX_LINES 4096
#define MAX_LINE 1024

static int read_lines(const char *file, char lines[][MAX_LINE])
{
    char path[MAX_LINE];
    int n = 0;
    snprintf(path, sizeof path, "%s", file);
    for (char *p = path; *p; p++)
        if (*p == '\\') *p = '/';
    FILE *f = fopen(path, "r");
    if (!f) return 0;
    while (n < MAX_LINES && fgets(lines[n], MAX_LINE, f)) {
        lines[n][strcspn(lines[n], "\r\n")] = 0;
        n++;
    }
    fclose(f);
    return n;
}

static int write_lines(const char *file, char lines[][MAX_LINE], int n)
{
    char path[MAX_LINE];
    snprintf(path, sizeof path, "%s", file);
    for (char *p = path; *p; p++)
        if (*p == '\\') *p = '/';
    FILE *f = fopen(path, "w");
    if (!f) return 0;
    for (int i = 0; i < n; i++)
        fprintf(f, "%s\n", lines[i]);
    fclose(f);
    return 1;
}

/* Copies s without its surrounding blanks into out. */
static void trim(const char *s, size_t len, char *out)
{
    while (len && isspace((unsigned char)*s)) s++, len--;
    while (len && isspace((unsigned char)s[len - 1])) len--;
    memcpy(out, s, len);
    out[len] = 0;
}

/* The section name when the line is a header, else NULL. */
static const char *section_of(const char *line, char *name)
{
    const char *s = line;
    while (isspace((unsigned char)*s)) s++;
    const char *end = strchr(s, ']');
    if (*s != '[' || !end) return NULL;
    trim(s + 1, end - s - 1, name);
    return name;
}

/* The key when the line is "key=value" (value into *value), else NULL. */
static const char *key_of(const char *line, char *key, const char **value)
{
    const char *eq = strchr(line, '=');
    if (!eq) return NULL;
    trim(line, eq - line, key);
    *value = eq + 1;
    return key;
}

/* Index of the key's line in the section, -1 when absent; *section_end gets the index after the
   section's last key line, or -1 when the section is absent. */
static int find(char lines[][MAX_LINE], int n, const char *app, const char *key, int *section_end)
{
    char name[MAX_LINE];
    const char *value;
    int inside = 0;
    *section_end = -1;
    for (int i = 0; i < n; i++) {
        if (section_of(lines[i], name)) {
            inside = strcasecmp(name, app) == 0;
            if (inside) *section_end = i + 1;
        } else if (inside && key_of(lines[i], name, &value)) {
            *section_end = i + 1;
            if (key && strcasecmp(name, key) == 0) return i;
        }
    }
    return -1;
}

static char lines[MAX_LINES][MAX_LINE];

int GetPrivateProfileStringA(const char *app, const char *key, const char *def, char *buf, int size, const char *file)
{
    char found[MAX_LINE], name[MAX_LINE];
    const char *value;
    int end;
    int n = read_lines(file, lines);
    int i = find(lines, n, app, key, &end);
    if (i >= 0) {
        key_of(lines[i], name, &value);
        trim(value, strlen(value), found);
    } else {
        trim(def ? def : "", def ? strlen(def) : 0, found);
    }
    if (size <= 0) return 0;
    int len = (int)strlen(found);
    if (len > size - 1) len = size - 1;
    memcpy(buf, found, len);
    buf[len] = 0;
    return len;
}

int GetPrivateProfileIntA(const char *app, const char *key, int def, const char *file)
{
    char found[MAX_LINE];
    static const char missing[] = "\x01";
    GetPrivateProfileStringA(app, key, missing, found, sizeof found, file);
    if (strcmp(found, missing) == 0) return def;
    return (int)strtol(found, NULL, 10);
}

/* A NULL value deletes the key, a NULL key the whole section; a NULL section only flushes, and
   nothing is cached here. */
int WritePrivateProfileStringA(const char *app, const char *key, const char *value, const char *file)
{
    char name[MAX_LINE];
    int end;
    if (!app) return 1;
    int n = read_lines(file, lines);
    int i = find(lines, n, app, key, &end);
    if (!key) {
        if (end < 0) return 1;
        int start = end - 1;
        while (!section_of(lines[start], name) || strcasecmp(name, app) != 0) start--;
        memmove(lines[start], lines[end], (size_t)(n - end) * MAX_LINE);
        n -= end - start;
    } else if (!value) {
        if (i < 0) return 1;
        memmove(lines[i], lines[i + 1], (size_t)(n - i - 1) * MAX_LINE);
        n--;
    } else if (i >= 0) {
        snprintf(lines[i], MAX_LINE, "%s=%s", key, value);
    } else {
        if (n + 2 > MAX_LINES) return 0;
        if (end < 0) {
            snprintf(lines[n++], MAX_LINE, "[%s]", app);
            end = n;
        }
        memmove(lines[end + 1], lines[end], (size_t)(n - end) * MAX_LINE);
        snprintf(lines[end], MAX_LINE, "%s=%s", key, value);
        n++;
    }
    return write_lines(file, lines, n);
}
