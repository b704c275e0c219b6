/* Stand-in for the two INI calls of Windows' Kernel32 that IronMan.vb declares
 * (GetPrivateProfileString, WritePrivateProfileString), so that Mono finds them as libKernel32.so.
 * It reads and writes real INI files: "[section]" lines, then "key=value" lines; names compare
 * without case, and backslashes in paths are taken as folder separators, as Windows does. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

static char *unix_path(const char *p) {
    char *s = strdup(p), *c;
    for (c = s; *c; c++) if (*c == '\\') *c = '/';
    return s;
}

static char *read_file(const char *path) {
    char *name = unix_path(path), *buf;
    FILE *f = fopen(name, "rb");
    long n;
    free(name);
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    n = ftell(f);
    fseek(f, 0, SEEK_SET);
    buf = malloc(n + 1);
    n = (long)fread(buf, 1, n, f);
    buf[n] = 0;
    fclose(f);
    return buf;
}

static char *trim(char *s) {
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

/* One line of the file: start and end bound the raw line; in_section is -1 on a section header,
 * else whether the line lies in the wanted section; key and value are set on a key=value line. */
typedef struct { const char *start, *end; int in_section; char key[256]; const char *value; } line_t;

static int next_line(const char **pos, const char *section, int *in_section, line_t *l) {
    const char *p = *pos, *e;
    char tmp[1024];
    size_t n;
    char *t;
    if (!*p) return 0;
    e = strchr(p, '\n');
    if (!e) e = p + strlen(p);
    l->start = p;
    l->end = *e ? e + 1 : e;
    l->key[0] = 0;
    l->value = NULL;
    n = (size_t)(e - p) < sizeof tmp - 1 ? (size_t)(e - p) : sizeof tmp - 1;
    memcpy(tmp, p, n);
    tmp[n] = 0;
    t = trim(tmp);
    if (*t == '[') {
        char *close = strchr(t, ']');
        if (close) *close = 0;
        *in_section = strcasecmp(trim(t + 1), section) == 0 ? 1 : 0;
        l->in_section = -1; /* header line */
    } else {
        char *eq = strchr(t, '=');
        l->in_section = *in_section;
        if (eq && *t != ';') {
            *eq = 0;
            strncpy(l->key, trim(t), sizeof l->key - 1);
            l->key[sizeof l->key - 1] = 0;
            l->value = p + ((eq + 1) - tmp);
        }
    }
    *pos = l->end;
    return 1;
}

static int copy_out(const char *src, size_t len, char *out, int size) {
    if (size <= 0) return 0;
    if (len > (size_t)size - 1) len = (size_t)size - 1;
    memcpy(out, src, len);
    out[len] = 0;
    return (int)len;
}

int GetPrivateProfileString(const char *section, const char *key, const char *def, char *out, int size, const char *file) {
    char *text = read_file(file);
    const char *pos = text;
    int in_section = 0, n = -1;
    line_t l;
    if (text) {
        while (next_line(&pos, section, &in_section, &l)) {
            if (l.in_section == 1 && l.key[0] && strcasecmp(l.key, key) == 0) {
                char value[1024];
                size_t len = (size_t)(l.end - l.value);
                if (len > sizeof value - 1) len = sizeof value - 1;
                memcpy(value, l.value, len);
                value[len] = 0;
                {
                    char *v = trim(value);
                    n = copy_out(v, strlen(v), out, size);
                }
                break;
            }
        }
        free(text);
    }
    if (n < 0) n = copy_out(def ? def : "", def ? strlen(def) : 0, out, size);
    return n;
}

int WritePrivateProfileString(const char *section, const char *key, const char *value, const char *file) {
    char *text = read_file(file), *name;
    const char *pos, *insert_at = NULL, *replace_start = NULL, *replace_end = NULL;
    int in_section = 0, found_section = 0;
    line_t l;
    FILE *f;
    if (!text) text = strdup("");
    pos = text;
    while (next_line(&pos, section, &in_section, &l)) {
        if (l.in_section == -1 && in_section) { found_section = 1; insert_at = l.end; }
        if (l.in_section == 1) {
            if (l.key[0]) insert_at = l.end;
            if (l.key[0] && strcasecmp(l.key, key) == 0) { replace_start = l.start; replace_end = l.end; break; }
        }
    }
    name = unix_path(file);
    f = fopen(name, "wb");
    free(name);
    if (!f) { free(text); return 0; }
    if (replace_start) {
        fwrite(text, 1, (size_t)(replace_start - text), f);
        fprintf(f, "%s=%s\n", key, value);
        fputs(replace_end, f);
    } else if (found_section) {
        if (insert_at > text && insert_at[-1] != '\n') {
            fwrite(text, 1, (size_t)(insert_at - text), f);
            fputc('\n', f);
        } else {
            fwrite(text, 1, (size_t)(insert_at - text), f);
        }
        fprintf(f, "%s=%s\n", key, value);
        fputs(insert_at, f);
    } else {
        fputs(text, f);
        if (*text && text[strlen(text) - 1] != '\n') fputc('\n', f);
        fprintf(f, "[%s]\n%s=%s\n", section, key, value);
    }
    fclose(f);
    free(text);
    return 1;
}

/* Mono may look the names up with the ANSI suffix. */
int GetPrivateProfileStringA(const char *s, const char *k, const char *d, char *o, int n, const char *f) { return GetPrivateProfileString(s, k, d, o, n, f); }
int WritePrivateProfileStringA(const char *s, const char *k, const char *v, const char *f) { return WritePrivateProfileString(s, k, v, f); }
