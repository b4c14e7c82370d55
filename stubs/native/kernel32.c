/* Stand-in for the Windows INI calls of kernel32 that SyneTec declares (GetPrivateProfileString
 * and WritePrivateProfileString, A and W). Mono hands every string over as UTF-8 char*, so both
 * forms take char*. "\" in a path becomes "/", and a bare file name is looked up in $WINDIR.
 * Also CloseHandle, for the handle of the LogonUser stand-in. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

#define MAXLINES 4096

static void ini_path(const char *file, char *out, size_t n)
{
    char p[4096];
    size_t i;
    snprintf(p, sizeof p, "%s", file ? file : "");
    for (i = 0; p[i]; i++) if (p[i] == '\\') p[i] = '/';
    if (!strchr(p, '/') && getenv("WINDIR")) snprintf(out, n, "%s/%s", getenv("WINDIR"), p);
    else snprintf(out, n, "%s", p);
}

static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

/* Reads the file into lines; returns the count, or -1 when it can't be opened. */
static int read_lines(const char *path, char **lines)
{
    char buf[4096];
    int n = 0;
    FILE *f = fopen(path, "r");
    if (!f) return -1;
    while (n < MAXLINES && fgets(buf, sizeof buf, f)) {
        buf[strcspn(buf, "\r\n")] = 0;
        lines[n++] = strdup(buf);
    }
    fclose(f);
    return n;
}

static int is_section(const char *line, const char *app)
{
    char tmp[4096], *t;
    snprintf(tmp, sizeof tmp, "%s", line);
    t = trim(tmp);
    if (*t != '[') return 0;
    t++;
    t[strcspn(t, "]")] = 0;
    return app == NULL || strcasecmp(trim(t), app) == 0;
}

/* Returns the start of the value when line holds key=value, else NULL. */
static const char *key_value(const char *line, const char *key)
{
    const char *eq = strchr(line, '=');
    char name[4096];
    if (!eq || (size_t)(eq - line) >= sizeof name) return NULL;
    memcpy(name, line, eq - line);
    name[eq - line] = 0;
    if (strcasecmp(trim(name), key) != 0) return NULL;
    eq++;
    while (*eq == ' ' || *eq == '\t') eq++;
    return eq;
}

int GetPrivateProfileStringA(const char *app, const char *key, const char *def, char *ret, int size, const char *file)
{
    char path[4096], *lines[MAXLINES];
    const char *val = def ? def : "", *v;
    char found[4096];
    int n, i, in = 0, len;
    if (!ret || size <= 0) return 0;
    ini_path(file, path, sizeof path);
    n = read_lines(path, lines);
    for (i = 0; i < n; i++) {
        if (is_section(lines[i], NULL)) in = is_section(lines[i], app);
        else if (in && key && (v = key_value(lines[i], key)) != NULL) {
            snprintf(found, sizeof found, "%s", v);
            val = trim(found);
            break; /* the first match wins */
        }
    }
    for (i = 0; i < n; i++) free(lines[i]);
    len = (int)strlen(val);
    if (len > size - 1) len = size - 1;
    memcpy(ret, val, len);
    ret[len] = 0;
    return len;
}

int GetPrivateProfileStringW(const char *app, const char *key, const char *def, char *ret, int size, const char *file)
{
    return GetPrivateProfileStringA(app, key, def, ret, size, file);
}

int WritePrivateProfileStringA(const char *app, const char *key, const char *value, const char *file)
{
    char path[4096], *lines[MAXLINES];
    int n, i, sec = -1, end = -1, hit = -1;
    FILE *f;
    if (!app) return 0;
    ini_path(file, path, sizeof path);
    n = read_lines(path, lines);
    if (n < 0) n = 0;
    for (i = 0; i < n; i++) {
        if (is_section(lines[i], NULL)) {
            if (sec >= 0 && end < 0) end = i;
            if (sec < 0 && is_section(lines[i], app)) sec = i;
        } else if (sec >= 0 && end < 0 && hit < 0 && key && key_value(lines[i], key)) hit = i;
    }
    if (sec >= 0 && end < 0) end = n;
    while (end > sec + 1 && sec >= 0 && *trim(lines[end - 1]) == 0) end--;
    f = fopen(path, "w");
    if (!f) { for (i = 0; i < n; i++) free(lines[i]); return 0; }
    for (i = 0; i < n; i++) {
        int skip = (key == NULL && sec >= 0 && i >= sec && i < end) || (i == hit && value == NULL);
        if (i == hit && value != NULL) fprintf(f, "%s=%s\r\n", key, value);
        else if (!skip) fprintf(f, "%s\r\n", lines[i]);
        if (key && value && hit < 0 && sec >= 0 && i == end - 1) fprintf(f, "%s=%s\r\n", key, value);
        free(lines[i]);
    }
    if (sec < 0 && key && value) fprintf(f, "[%s]\r\n%s=%s\r\n", app, key, value);
    fclose(f);
    return 1;
}

int WritePrivateProfileStringW(const char *app, const char *key, const char *value, const char *file)
{
    return WritePrivateProfileStringA(app, key, value, file);
}

/* The handle LogonUser gives (advapi32.c) holds nothing, so closing it always succeeds. */
int CloseHandle(void *handle)
{
    return 1;
}
