/* Stand-in for the two profile (INI file) functions of Windows' kernel32 that the site declares:
 * GetPrivateProfileString and WritePrivateProfileStringA. Built into libkernel32.so and found
 * through LD_LIBRARY_PATH. Section and key names match case-insensitively; '\' in a path is '/'. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

static char *unix_path(const char *path) {
    char *p = strdup(path), *c;
    for (c = p; *c; c++) if (*c == '\\') *c = '/';
    return p;
}

static char *trim(char *s) {
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

/* Reads the whole file into memory, or NULL when it does not exist. */
static char *read_all(const char *path) {
    FILE *f = fopen(path, "rb");
    long n;
    char *buf;
    if (!f) return NULL;
    fseek(f, 0, SEEK_END); n = ftell(f); fseek(f, 0, SEEK_SET);
    buf = malloc(n + 1);
    n = (long)fread(buf, 1, n, f);
    buf[n] = 0;
    fclose(f);
    return buf;
}

/* Cuts the next line off *p (without its line end) and moves *p past it; NULL at the end. */
static char *next_line(char **p) {
    char *line = *p, *e;
    if (!line || !*line) return NULL;
    e = line + strcspn(line, "\r\n");
    if (*e == '\r' && e[1] == '\n') { *e = 0; *p = e + 2; }
    else if (*e) { *e = 0; *p = e + 1; }
    else *p = e;
    return line;
}

/* Is this line "[section]"? */
static int is_section(const char *line, const char *section) {
    char tmp[1024], *t, *e;
    snprintf(tmp, sizeof tmp, "%s", line);
    t = trim(tmp);
    if (*t != '[' || !(e = strchr(t, ']'))) return -1;
    *e = 0;
    return section && strcasecmp(trim(t + 1), section) == 0;
}

/* Is this line "key=..."? Returns the value's start or NULL. */
static const char *key_value(const char *line, const char *key) {
    char tmp[1024], *eq;
    snprintf(tmp, sizeof tmp, "%s", line);
    if (!(eq = strchr(tmp, '='))) return NULL;
    *eq = 0;
    if (strcasecmp(trim(tmp), key) != 0) return NULL;
    return strchr(line, '=') + 1;
}

int GetPrivateProfileString(const char *section, const char *key, const char *def,
                            char *out, int size, const char *file) {
    char *path = unix_path(file), *text = read_all(path), *line, *save = text, *value = NULL;
    int in = 0, n;
    free(path);
    if (text) {
        while ((line = next_line(&save))) {
            int s = is_section(line, section);
            if (s >= 0) { in = s; continue; }
            if (in && key_value(line, key)) { value = trim((char *)key_value(line, key)); break; }
        }
    }
    if (!value) value = (char *)(def ? def : "");
    if (size <= 0) { free(text); return 0; }
    n = (int)strlen(value);
    if (n > size - 1) n = size - 1;
    memcpy(out, value, n);
    out[n] = 0;
    free(text);
    return n;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value, const char *file) {
    char *path = unix_path(file), *text = read_all(path), *line, *save = text;
    FILE *f = fopen(path, "wb");
    int in = 0, seen_section = 0, done = 0;
    free(path);
    if (!f) { free(text); return 0; }
    if (!value) value = "";
    if (text) {
        while ((line = next_line(&save))) {
            int s = is_section(line, section);
            if (s >= 0) {
                if (in && !done) { fprintf(f, "%s=%s\r\n", key, value); done = 1; }
                in = s;
                if (s) seen_section = 1;
            } else if (in && !done && key_value(line, key)) {
                fprintf(f, "%s=%s\r\n", key, value);
                done = 1;
                continue;
            }
            fprintf(f, "%s\r\n", line);
        }
    }
    if (!done) {
        if (!seen_section) fprintf(f, "[%s]\r\n", section);
        fprintf(f, "%s=%s\r\n", key, value);
    }
    fclose(f);
    free(text);
    return 1;
}
