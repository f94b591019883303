/*
 * Stand-in for the two INI functions of Windows' kernel32 that 009_HelperFunctions' cWindows
 * declares (GetPrivateProfileStringA, WritePrivateProfileStringA). Linux has no kernel32: built as
 * libkernel32.so and found by Mono through LD_LIBRARY_PATH, it reads and writes real INI files.
 * Sections and keys match without regard to case; values are kept as written.
 * Build: gcc -shared -fPIC -o libkernel32.so kernel32.c
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

/* Reads the file into lines; returns the count (0 when the file is missing). */
static int read_lines(const char *file, char ***lines)
{
    FILE *f = fopen(file, "r");
    char buf[4096];
    int n = 0, cap = 0;
    *lines = NULL;
    if (!f) return 0;
    while (fgets(buf, sizeof buf, f)) {
        buf[strcspn(buf, "\r\n")] = 0;
        if (n == cap) *lines = realloc(*lines, (cap = cap * 2 + 16) * sizeof(char *));
        (*lines)[n++] = strdup(buf);
    }
    fclose(f);
    return n;
}

/* Is line a "[section]" header, and is it the named one (name may be NULL: any section)? */
static int is_section(const char *line, const char *name)
{
    char tmp[4096], *t, *e;
    strncpy(tmp, line, sizeof tmp - 1);
    tmp[sizeof tmp - 1] = 0;
    t = trim(tmp);
    if (*t != '[' || !(e = strchr(t, ']'))) return 0;
    *e = 0;
    return name == NULL || strcasecmp(trim(t + 1), name) == 0;
}

/* If line is "key=value" for key, returns a pointer to the value inside line. */
static const char *key_value(const char *line, const char *key)
{
    const char *eq = strchr(line, '=');
    char tmp[4096];
    size_t len;
    if (!eq || (len = (size_t)(eq - line)) >= sizeof tmp) return NULL;
    memcpy(tmp, line, len);
    tmp[len] = 0;
    if (strcasecmp(trim(tmp), key) != 0) return NULL;
    eq++;
    while (isspace((unsigned char)*eq)) eq++;
    return eq;
}

static void free_lines(char **lines, int n)
{
    while (n > 0) free(lines[--n]);
    free(lines);
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *ret, int size, const char *file)
{
    char **lines, val[4096];
    const char *found = NULL, *v;
    int n = read_lines(file, &lines), i, in = 0, len;
    for (i = 0; i < n && !found; i++) {
        if (is_section(lines[i], NULL)) in = is_section(lines[i], section);
        else if (in && (v = key_value(lines[i], key))) found = v;
    }
    strncpy(val, found ? found : (def ? def : ""), sizeof val - 1);
    val[sizeof val - 1] = 0;
    v = trim(val);
    len = (int)strlen(v);
    if (size <= 0) len = 0;
    else if (len > size - 1) len = size - 1;
    memcpy(ret, v, len);
    if (size > 0) ret[len] = 0;
    free_lines(lines, n);
    return len;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value, const char *file)
{
    char **lines;
    int n = read_lines(file, &lines), i, in = 0, sect = -1, at = -1, last = -1;
    FILE *f;
    for (i = 0; i < n; i++) {
        if (is_section(lines[i], NULL)) {
            in = is_section(lines[i], section);
            if (in) sect = i;
        } else if (in) {
            if (key && key_value(lines[i], key)) at = i;
            if (*lines[i]) last = i;
        }
    }
    if (!(f = fopen(file, "w"))) {
        free_lines(lines, n);
        return 0;
    }
    for (i = 0; i < n; i++) {
        if (i == at) {
            if (value) fprintf(f, "%s=%s\n", key, value);
            continue;
        }
        if (i == sect && !key) { /* no key: the whole section goes */
            for (i++; i < n && !is_section(lines[i], NULL); i++) ;
            i--;
            continue;
        }
        fprintf(f, "%s\n", lines[i]);
        if (at < 0 && key && value && i == (last >= 0 ? last : sect)) fprintf(f, "%s=%s\n", key, value);
    }
    if (sect < 0 && key && value) fprintf(f, "[%s]\n%s=%s\n", section, key, value);
    fclose(f);
    free_lines(lines, n);
    return 1;
}
