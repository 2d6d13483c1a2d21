/* Stand-in of kernel32 for the two calls the add-in makes, GetPrivateProfileStringA and
   WritePrivateProfileStringA: INI files read and written for real, section and key names
   compared without regard to case. Mono passes the strings as UTF-8. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static char *load(const char *path) {
    FILE *f = fopen(path, "rb");
    long n = 0;
    char *s;
    if (f && fseek(f, 0, SEEK_END) == 0) n = ftell(f);
    s = calloc(1, n + 1);
    if (f) {
        rewind(f);
        n = fread(s, 1, n, f);
        fclose(f);
    }
    s[n] = 0;
    return s;
}

/* The text from p to e, less white space at both ends, is name. */
static int same(const char *p, const char *e, const char *name) {
    while (p < e && isspace((unsigned char)*p)) p++;
    while (e > p && isspace((unsigned char)e[-1])) e--;
    return strlen(name) == (size_t)(e - p) && strncasecmp(p, name, e - p) == 0;
}

/* Returns the start of the line that holds key in section, and sets *end to the end of its
   value. Without one, returns NULL and sets *end to where a line for the key goes: after the
   section's last line, or NULL when there is no such section. */
static char *find(char *s, const char *section, const char *key, char **end) {
    char *p, *e, *q, *r;
    int in = 0;
    *end = NULL;
    for (p = s; *p; p = *e ? e + 1 : e) {
        e = strchr(p, '\n');
        if (!e) e = p + strlen(p);
        for (q = p; q < e && isspace((unsigned char)*q); q++) {}
        if (*q == '[') {
            if (in) return NULL;
            r = memchr(q, ']', e - q);
            in = r && same(q + 1, r, section);
        } else if (in && (r = memchr(q, '=', e - q)) && same(q, r, key)) {
            while (e > r + 1 && isspace((unsigned char)e[-1])) e--;
            *end = e;
            return p;
        }
        if (in && q < e) *end = *e ? e + 1 : e;
    }
    return NULL;
}

long GetPrivateProfileStringA(const char *section, const char *key, const char *fallback,
                              char *buffer, int size, const char *path) {
    char *s = load(path), *end, *line = find(s, section, key, &end);
    const char *v = fallback ? fallback : "";
    size_t n = strlen(v);
    if (line) {
        for (v = strchr(line, '=') + 1; v < end && isspace((unsigned char)*v); v++) {}
        n = end - v;
    }
    if (n >= (size_t)size) n = size - 1;
    memcpy(buffer, v, n);
    buffer[n] = 0;
    free(s);
    return (long)n;
}

long WritePrivateProfileStringA(const char *section, const char *key, const char *value,
                                const char *path) {
    char *s = load(path), *end, *line = find(s, section, key, &end);
    FILE *f = fopen(path, "wb");
    if (!f) {
        free(s);
        return 0;
    }
    if (line) {
        fwrite(s, 1, line - s, f);
        fprintf(f, "%s=%s%s", key, value, end);
    } else if (end) {
        fwrite(s, 1, end - s, f);
        fprintf(f, "%s%s=%s\n%s", end > s && end[-1] != '\n' ? "\n" : "", key, value, end);
    } else {
        fprintf(f, "%s%s[%s]\n%s=%s\n", s, *s && s[strlen(s) - 1] != '\n' ? "\n" : "", section, key,
                value);
    }
    fclose(f);
    free(s);
    return 1;
}
