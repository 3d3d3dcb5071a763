/* Stands in for the Windows kernel32.dll INI-file functions (GetPrivateProfileString A/W,
 * WritePrivateProfileString A/W, and the console calls
 * GetConsoleWindow, AllocConsole, FreeConsole) for the Mono build on Linux; an exe's .config maps
 * "kernel32.dll" to this library with a <dllmap>. Files are read and written as UTF-8 bytes
 * (Mono marshals "ANSI" strings as UTF-8); W entry points convert from/to UTF-16. Windows paths
 * with backslashes are accepted. Sections and keys compare case-insensitively (ASCII). */
#include <ctype.h>
#include <iconv.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

typedef struct { char **l; int n; } Ini;

static void load(const char *name, Ini *f) {
    char *p = strdup(name), *s = NULL, *e; size_t cap = 0; FILE *fp;
    for (e = p; *e; e++) if (*e == '\\') *e = '/';
    f->l = NULL; f->n = 0;
    if ((fp = fopen(p, "rb"))) {
        while (getline(&s, &cap, fp) >= 0) {
            e = s + strcspn(s, "\r\n"); *e = 0;
            f->l = realloc(f->l, (f->n + 1) * sizeof *f->l); f->l[f->n++] = strdup(s);
        }
        free(s); fclose(fp);
    }
    free(p);
}

static int save(const char *name, Ini *f) {
    char *p = strdup(name), *e; FILE *fp; int ok;
    for (e = p; *e; e++) if (*e == '\\') *e = '/';
    if ((ok = (fp = fopen(p, "wb")) != NULL)) {
        for (int i = 0; i < f->n; i++) fprintf(fp, "%s\r\n", f->l[i]);
        ok = fclose(fp) == 0;
    }
    free(p);
    return ok;
}

static void drop(Ini *f) { for (int i = 0; i < f->n; i++) free(f->l[i]); free(f->l); }

/* Trims s..e in place; returns the start. */
static char *trim(char *s, char **e) {
    while (s < *e && isspace((unsigned char)*s)) s++;
    while (*e > s && isspace((unsigned char)(*e)[-1])) (*e)--;
    return s;
}

/* Line kind: 0 blank/comment, 1 "[section]" (a = name), 2 "key=value" (a = key, b = value). */
static int parse(const char *line, int first, char *a, char *b) {
    char *s = strdup(line), *p = s, *e = s + strlen(s), *q;
    int k = 0;
    if (first && !strncmp(p, "\xEF\xBB\xBF", 3)) p += 3;
    p = trim(p, &e); *e = 0;
    if (*p == '[') {
        if ((q = strchr(++p, ']'))) e = q;
        p = trim(p, &e); *e = 0; strcpy(a, p); k = 1;
    } else if (*p && *p != ';') {
        if ((q = strchr(p, '='))) {
            char *v = q + 1, *ve = e;
            v = trim(v, &ve); *ve = 0;
            if (ve - v >= 2 && (*v == '"' || *v == '\'') && ve[-1] == *v) { v++; ve[-1] = 0; }
            strcpy(b, v); e = q;
        } else *b = 0;
        p = trim(p, &e); *e = 0; strcpy(a, p); k = 2;
    }
    free(s);
    return k;
}

/* Full result in UTF-8: a value, or a list of names each ending in NUL (len counts those NULs). */
static char *get(const char *sec, const char *key, const char *def, const char *file, int *len) {
    Ini f; char *out = malloc(1), *a, *b; int n = 0, in = 0, found = 0;
    load(file, &f);
    for (int i = 0; i < f.n && !found; i++) {
        a = malloc(strlen(f.l[i]) + 1); b = malloc(strlen(f.l[i]) + 1);
        int k = parse(f.l[i], i == 0, a, b);
        char *add = NULL;
        if (k == 1) { in = sec && !strcasecmp(a, sec); if (!sec) add = a; }
        else if (k == 2 && in && !key) add = a;
        else if (k == 2 && in && !strcasecmp(a, key)) { found = 1; n = strlen(b); out = realloc(out, n + 1); strcpy(out, b); }
        if (add) { out = realloc(out, n + strlen(add) + 2); strcpy(out + n, add); n += strlen(add) + 1; }
        free(a); free(b);
    }
    drop(&f);
    if (sec && key && !found) {
        const char *d = def ? def : "", *e = d + strlen(d);
        while (e > d && e[-1] == ' ') e--;
        n = e - d; out = realloc(out, n + 1); memcpy(out, d, n);
    }
    out[n] = 0;
    *len = n;
    return out;
}

/* Copies len units (size w) into dst of n units with Windows truncation rules; returns units copied. */
static int put(void *dst, int n, const void *src, int len, int list, int w) {
    char *d = dst;
    if (!dst || n <= 0) return 0;
    if (list && n < 2) { memset(d, 0, w); return 0; }
    if (len + list < n) {
        memcpy(d, src, (size_t)len * w); memset(d + (size_t)len * w, 0, w);
        if (list && len == 0) memset(d + w, 0, w);
        return len;
    }
    len = n - 1 - list;
    memcpy(d, src, (size_t)len * w); memset(d + (size_t)len * w, 0, (size_t)(n - len) * w);
    return len;
}

static int setval(const char *sec, const char *key, const char *val, const char *file) {
    Ini f; int in = 0, s0 = -1, last = -1, hit = -1, ok = 1, changed = 1;
    if (!sec) return 0;
    load(file, &f);
    for (int i = 0; i < f.n; i++) {
        char *a = malloc(strlen(f.l[i]) + 1), *b = malloc(strlen(f.l[i]) + 1);
        int k = parse(f.l[i], i == 0, a, b);
        if (k == 1 && in) in = 2;  /* next section: stop looking */
        if (k == 1 && !in && !strcasecmp(a, sec)) { in = 1; s0 = last = i; }
        else if (k && in == 1) { last = i; if (k == 2 && key && hit < 0 && !strcasecmp(a, key)) hit = i; }
        free(a); free(b);
    }
    if (!key) {  /* delete the whole section */
        if (s0 < 0) changed = 0;
        else {
            int e = s0 + 1;
            while (e < f.n) { char *a = malloc(strlen(f.l[e]) + 1), *b = malloc(strlen(f.l[e]) + 1);
                int k = parse(f.l[e], 0, a, b); free(a); free(b); if (k == 1) break; e++; }
            for (int i = s0; i < e; i++) free(f.l[i]);
            memmove(f.l + s0, f.l + e, (f.n - e) * sizeof *f.l); f.n -= e - s0;
        }
    } else if (!val) {  /* delete the key */
        if (hit < 0) changed = 0;
        else { free(f.l[hit]); memmove(f.l + hit, f.l + hit + 1, (f.n - hit - 1) * sizeof *f.l); f.n--; }
    } else {
        char *line = malloc(strlen(key) + strlen(val) + strlen(hit >= 0 ? f.l[hit] : "") + 2);
        if (hit >= 0) {  /* keep the stored key name, replace the value */
            char *b = malloc(strlen(f.l[hit]) + 1);
            parse(f.l[hit], hit == 0, line, b); free(b);
            strcat(strcat(line, "="), val);
            free(f.l[hit]); f.l[hit] = line;
        } else {
            int at = f.n, add = 1;
            if (s0 < 0) add = 2; else at = last + 1;
            f.l = realloc(f.l, (f.n + add) * sizeof *f.l);
            memmove(f.l + at + add, f.l + at, (f.n - at) * sizeof *f.l); f.n += add;
            if (s0 < 0) { f.l[at] = malloc(strlen(sec) + 3); sprintf(f.l[at++], "[%s]", sec); }
            sprintf(line, "%s=%s", key, val); f.l[at] = line;
        }
    }
    if (changed) ok = save(file, &f);
    drop(&f);
    return ok;
}

/* ---- UTF-16 helpers for the W entry points ---- */
static char *u8(const uint16_t *s) {
    if (!s) return NULL;
    size_t n = 0; while (s[n]) n++;
    size_t il = n * 2, ol = n * 3 + 1; char *out = calloc(ol, 1), *ip = (char *)s, *op = out;
    iconv_t cd = iconv_open("UTF-8", "UTF-16LE"); iconv(cd, &ip, &il, &op, &ol); iconv_close(cd);
    return out;
}

static uint16_t *u16(const char *s, int len, int *outlen) {
    size_t il = len, ol = (size_t)len * 2 + 2; uint16_t *out = calloc(ol, 1); char *ip = (char *)s, *op = (char *)out;
    iconv_t cd = iconv_open("UTF-16LE", "UTF-8"); iconv(cd, &ip, &il, &op, &ol); iconv_close(cd);
    *outlen = (uint16_t *)op - out;
    return out;
}

int GetPrivateProfileStringA(const char *sec, const char *key, const char *def, char *buf, int n, const char *file) {
    int len; char *r = get(sec, key, def, file, &len);
    int c = put(buf, n, r, len, !sec || !key, 1);
    free(r);
    return c;
}

int WritePrivateProfileStringA(const char *sec, const char *key, const char *val, const char *file) {
    return setval(sec, key, val, file);
}

int GetPrivateProfileStringW(const uint16_t *sec, const uint16_t *key, const uint16_t *def, uint16_t *buf, int n, const uint16_t *file) {
    char *s = u8(sec), *k = u8(key), *d = u8(def), *f = u8(file);
    int len, wl; char *r = get(s, k, d, f, &len); uint16_t *w = u16(r, len, &wl);
    int c = put(buf, n, w, wl, !s || !k, 2);
    free(s); free(k); free(d); free(f); free(r); free(w);
    return c;
}

int WritePrivateProfileStringW(const uint16_t *sec, const uint16_t *key, const uint16_t *val, const uint16_t *file) {
    char *s = u8(sec), *k = u8(key), *v = u8(val), *f = u8(file);
    int r = setval(s, k, v, f);
    free(s); free(k); free(v); free(f);
    return r;
}

/* The console calls of 002's debug console: the Mono process's console is its standard output,
 * so there is a console "window" exactly when stdout is a terminal; allocating or freeing one
 * leaves stdout as it is. */
#include <unistd.h>
void *GetConsoleWindow(void) { return isatty(1) ? (void *)1 : NULL; }
int AllocConsole(void) { return 1; }
int FreeConsole(void) { return 1; }
