/* Stand-in for Windows' Kernel32 profile functions, GetPrivateProfileString and
 * WritePrivateProfileString, as the script's Declares call them under Mono (UTF-8 strings).
 * Sections and keys match without regard to case; backslashes in paths are folders. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static char *unix_path(const char *p) {
    char *s = strdup(p);
    for (char *c = s; *c; c++) if (*c == '\\') *c = '/';
    return s;
}

static char *trim(char *s) {
    while (isspace((unsigned char)*s)) s++;
    char *e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

/* Reads the file into lines; returns the count, 0 when there is no file. */
static int read_lines(const char *path, char ***out) {
    FILE *f = fopen(path, "r");
    int n = 0, cap = 16;
    char **lines = malloc(cap * sizeof *lines), buf[4096];
    if (f) {
        while (fgets(buf, sizeof buf, f)) {
            buf[strcspn(buf, "\r\n")] = 0;
            if (n == cap) lines = realloc(lines, (cap *= 2) * sizeof *lines);
            lines[n++] = strdup(buf);
        }
        fclose(f);
    }
    *out = lines;
    return n;
}

/* Is line a section header with this name? */
static int is_section(const char *line, const char *name) {
    char tmp[4096];
    strncpy(tmp, line, sizeof tmp - 1);
    tmp[sizeof tmp - 1] = 0;
    char *t = trim(tmp);
    size_t l = strlen(t);
    if (l < 2 || t[0] != '[' || t[l - 1] != ']') return 0;
    t[l - 1] = 0;
    return name == NULL || strcasecmp(trim(t + 1), name) == 0;
}

/* If line is "key=value" for this key, returns the value's start in line. */
static const char *key_value(const char *line, const char *key) {
    const char *eq = strchr(line, '=');
    if (!eq) return NULL;
    char tmp[4096];
    size_t l = (size_t)(eq - line) < sizeof tmp - 1 ? (size_t)(eq - line) : sizeof tmp - 1;
    memcpy(tmp, line, l);
    tmp[l] = 0;
    if (strcasecmp(trim(tmp), key) != 0) return NULL;
    eq++;
    while (isspace((unsigned char)*eq)) eq++;
    return eq;
}

int GetPrivateProfileString(const char *section, const char *key, const char *def,
                            char *buffer, int size, const char *file) {
    char *path = unix_path(file), **lines;
    int n = read_lines(path, &lines), in = 0;
    const char *value = def ? def : "";
    char *found = NULL;
    for (int i = 0; i < n && !found; i++) {
        if (is_section(lines[i], NULL)) in = is_section(lines[i], section);
        else if (in) {
            const char *v = key_value(lines[i], key);
            if (v) found = trim(strdup(v));
        }
    }
    if (found) value = found;
    int count = 0;
    if (size > 0) {
        count = (int)strlen(value) < size - 1 ? (int)strlen(value) : size - 1;
        memcpy(buffer, value, count);
        buffer[count] = 0;
    }
    for (int i = 0; i < n; i++) free(lines[i]);
    free(lines);
    free(found);
    free(path);
    return count;
}

int WritePrivateProfileString(const char *section, const char *key, const char *value,
                              const char *file) {
    char *path = unix_path(file), **lines;
    int n = read_lines(path, &lines), in = 0, sec = -1, last = -1, hit = -1;
    for (int i = 0; i < n && hit < 0; i++) {
        if (is_section(lines[i], NULL)) {
            in = is_section(lines[i], section);
            if (in) sec = last = i;
        } else if (in) {
            if (key_value(lines[i], key)) hit = i;
            else if (*lines[i]) last = i;
        }
    }
    FILE *f = fopen(path, "w");
    if (!f) { free(path); return 0; }
    for (int i = 0; i < n; i++) {
        if (i == hit) fprintf(f, "%s=%s\n", key, value);
        else fprintf(f, "%s\n", lines[i]);
        if (hit < 0 && i == last) fprintf(f, "%s=%s\n", key, value);
    }
    if (sec < 0) fprintf(f, "%s[%s]\n%s=%s\n", n > 0 ? "\n" : "", section, key, value);
    fclose(f);
    for (int i = 0; i < n; i++) free(lines[i]);
    free(lines);
    free(path);
    return 1;
}
