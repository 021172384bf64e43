/* Stand-in for Windows' kernel32 INI calls (GetPrivateProfileStringW, WritePrivateProfileStringW)
   so MSET2 can read and write MSET2.ini under Mono on Linux; Mono hands the strings over as UTF-8 char*. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

typedef struct { long sec, sec_end, key, key_end, val, val_end; } Hit;

static char *slurp(const char *file, long *n) {
    FILE *f = fopen(file, "rb");
    char *b = NULL;
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    *n = ftell(f);
    rewind(f);
    if (*n >= 0 && (b = malloc(*n + 1)) && fread(b, 1, *n, f) == (size_t)*n) b[*n] = 0;
    else { free(b); b = NULL; }
    fclose(f);
    return b;
}

static void trim(const char **s, const char **e) {
    while (*s < *e && isspace((unsigned char)**s)) (*s)++;
    while (*e > *s && isspace((unsigned char)(*e)[-1])) (*e)--;
}

static int same(const char *s, const char *e, const char *name) {
    while (s < e && *name && tolower((unsigned char)*s) == tolower((unsigned char)*name)) s++, name++;
    return s == e && !*name;
}

static Hit scan(const char *b, long n, const char *sec, const char *key) {
    Hit h = { -1, -1, -1, -1, -1, -1 };
    int in = 0;
    for (long ls = 0, le; ls < n; ls = le) {
        const char *s = b + ls, *nl = memchr(s, '\n', n - ls), *e = nl ? nl : b + n, *q;
        le = e - b + (nl != NULL);
        trim(&s, &e);
        if (s < e && *s == '[') {
            if (in) break;
            if ((q = memchr(s, ']', e - s))) e = q;
            s++;
            trim(&s, &e);
            if ((in = same(s, e, sec))) h.sec = ls, h.sec_end = le;
        } else if (in && s < e) {
            h.sec_end = le;
            if (*s == ';' || !key || h.key >= 0 || !(q = memchr(s, '=', e - s))) continue;
            const char *ke = q, *v = q + 1, *ve = e;
            trim(&s, &ke);
            trim(&v, &ve);
            if (same(s, ke, key)) h.key = ls, h.key_end = le, h.val = v - b, h.val_end = ve - b;
        }
    }
    return h;
}

int GetPrivateProfileStringW(const char *sec, const char *key, const char *def, char *ret, int size, const char *file) {
    long n = 0;
    char *b = sec && key && file ? slurp(file, &n) : NULL;
    const char *v = def ? def : "";
    size_t len = strlen(v);
    int chars = 0;
    Hit h = b ? scan(b, n, sec, key) : (Hit){ .key = -1 };
    if (h.key >= 0) v = b + h.val, len = h.val_end - h.val;
    if (ret && size > 0) {
        if (len >= (size_t)size)
            for (len = size - 1; len && (v[len] & 0xC0) == 0x80; len--);
        memcpy(ret, v, len);
        ret[len] = 0;
        for (size_t i = 0; i < len; i++) chars += (ret[i] & 0xC0) != 0x80;
    }
    free(b);
    return chars;
}

int WritePrivateProfileStringW(const char *sec, const char *key, const char *val, const char *file) {
    long n = 0, a = 0, z = 0;
    char *b = sec && file ? slurp(file, &n) : NULL;
    FILE *f;
    if (!b && (!sec || !file || !(b = calloc(1, 1)))) return 0;
    const char *eol = strchr(b, '\n') && !strstr(b, "\r\n") ? "\n" : "\r\n";
    Hit h = scan(b, n, sec, key);
    if (!key) a = h.sec, z = h.sec_end;
    else if (h.key >= 0) a = val ? h.val : h.key, z = val ? h.val_end : h.key_end;
    else a = z = h.sec >= 0 ? h.sec_end : n;
    if (a < 0 || (key && !val && h.key < 0)) { free(b); return 1; }
    if (!(f = fopen(file, "wb"))) { free(b); return 0; }
    fwrite(b, 1, a, f);
    if (key && val && h.key >= 0) fputs(val, f);
    else if (key && val) {
        if (a == n && n && b[n - 1] != '\n') fputs(eol, f);
        if (h.sec < 0) fprintf(f, "[%s]%s", sec, eol);
        fprintf(f, "%s=%s%s", key, val, eol);
    }
    fwrite(b + z, 1, n - z, f);
    free(b);
    return fclose(f) == 0;
}
