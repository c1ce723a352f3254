/* Stands in for kernel32's GetPrivateProfileStringW and WritePrivateProfileStringW, the two Windows INI
 * functions that 001_EvdaTo/src/INIHelper.vb declares, so INIHelper reads and writes INI files under Mono.
 * setup.sh builds it into libkernel32.so; a dllmap in Mono's config points INIHelper's calls here.
 * INIHelper's Declare passes each ByVal String as a VB by-ref string (VBByRefStr). Mono marshals those as
 * UTF-8 char buffers whatever the Unicode keyword says, and copies the result buffer back by its original
 * length, so the strings here are UTF-8 and the returned count is in UTF-16 characters, as Substring expects.
 * Section and key names match without regard to case; values lose surrounding blanks and quotes, as on
 * Windows. The file is read and written as UTF-8 text; backslashes in its path become slashes. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static char *path_of(const char *p)
{
    char *s = strdup(p), *q;
    for (q = s; *q; q++) if (*q == '\\') *q = '/';
    return s;
}

static char *read_file(const char *path, long *size)
{
    FILE *f = fopen(path, "rb");
    if (!f) { *size = 0; return calloc(1, 1); }
    fseek(f, 0, SEEK_END);
    *size = ftell(f);
    fseek(f, 0, SEEK_SET);
    char *b = malloc(*size + 1);
    *size = (long)fread(b, 1, *size, f);
    b[*size] = 0;
    fclose(f);
    return b;
}

static void trim(const char **s, const char **e)
{
    while (*s < *e && (**s == ' ' || **s == '\t')) (*s)++;
    while (*e > *s && ((*e)[-1] == ' ' || (*e)[-1] == '\t' || (*e)[-1] == '\r')) (*e)--;
}

static int same(const char *s, const char *e, const char *name)
{
    return (size_t)(e - s) == strlen(name) && strncasecmp(s, name, e - s) == 0;
}

/* Walks the lines of buf. Returns the start of the section's header line (or NULL), and sets *end to the
 * end of its last line; sets *key_line and *key_end to the key's line, and *value and *value_end to its value. */
static const char *find(const char *buf, const char *section, const char *key, const char **end,
                        const char **key_line, const char **key_end, const char **value, const char **value_end)
{
    const char *sect = NULL, *line = buf;
    *key_line = NULL;
    while (*line) {
        const char *nl = strchr(line, '\n'), *le = nl ? nl : line + strlen(line);
        const char *s = line, *e = le;
        trim(&s, &e);
        if (s < e && *s == '[') {
            if (sect) break;
            const char *close = memchr(s, ']', e - s);
            if (close) { const char *ns = s + 1, *ne = close; trim(&ns, &ne); if (same(ns, ne, section)) sect = line; }
        } else if (sect && key && !*key_line) {
            const char *eq = memchr(s, '=', e - s);
            const char *ks = s, *ke = eq ? eq : e;
            trim(&ks, &ke);
            if (eq && same(ks, ke, key)) {
                *key_line = line; *key_end = nl ? nl + 1 : le;
                *value = eq + 1; *value_end = e;
                trim(value, value_end);
                if (*value_end - *value >= 2 && (**value == '"' || **value == '\'') && (*value_end)[-1] == **value) { (*value)++; (*value_end)--; }
            }
        }
        if (sect && s < e) *end = nl ? nl + 1 : le;
        line = nl ? nl + 1 : le;
    }
    return sect;
}

/* Copies at most size - 1 bytes of whole UTF-8 characters and a closing null; returns the UTF-16 length. */
static unsigned copy_value(char *ret, unsigned size, const char *v, size_t len)
{
    size_t n = len < size - 1 ? len : size - 1;
    unsigned chars = 0;
    size_t i;
    while (n && n < len && ((unsigned char)v[n] & 0xC0) == 0x80) n--;
    memcpy(ret, v, n);
    ret[n] = 0;
    for (i = 0; i < n; i++) {
        unsigned char c = v[i];
        if ((c & 0xC0) != 0x80) chars += c >= 0xF0 ? 2 : 1;
    }
    return chars;
}

unsigned GetPrivateProfileStringW(const char *app, const char *key, const char *def, char *ret, unsigned size, const char *file)
{
    if (!ret || size == 0) return 0;
    char *path = path_of(file ? file : "");
    long n;
    char *buf = read_file(path, &n);
    const char *end, *kl, *ke, *v = NULL, *ve = NULL;
    unsigned copied;
    if (app && key && find(buf, app, key, &end, &kl, &ke, &v, &ve) && kl) {
        copied = copy_value(ret, size, v, ve - v);
    } else {
        const char *d = def ? def : "";
        size_t len = strlen(d);
        while (len && d[len - 1] == ' ') len--;
        copied = copy_value(ret, size, d, len);
    }
    free(buf);
    free(path);
    return copied;
}

/* A NULL value removes the key, a NULL key the whole section; a new section goes at the end of the file. */
int WritePrivateProfileStringW(const char *app, const char *key, const char *value, const char *file)
{
    if (!app || !file) return 0;
    char *path = path_of(file);
    long n;
    char *buf = read_file(path, &n);
    const char *end = buf, *kl = NULL, *ke = NULL, *v, *ve;
    const char *start = find(buf, app, key, &end, &kl, &ke, &v, &ve);
    FILE *f = fopen(path, "wb");
    int ok = f != NULL;
    if (f) {
        if (!start) {
            fwrite(buf, 1, n, f);
            if (key && value) fprintf(f, "%s[%s]\r\n%s=%s\r\n", n && buf[n - 1] != '\n' ? "\r\n" : "", app, key, value);
        } else if (!key) {
            fwrite(buf, 1, start - buf, f);
            fputs(end, f);
        } else if (kl) {
            fwrite(buf, 1, kl - buf, f);
            if (value) fprintf(f, "%s=%s\r\n", key, value);
            fputs(ke, f);
        } else {
            fwrite(buf, 1, end - buf, f);
            if (value) fprintf(f, "%s%s=%s\r\n", end > buf && end[-1] != '\n' ? "\r\n" : "", key, value);
            fputs(end, f);
        }
        fclose(f);
    }
    free(buf);
    free(path);
    return ok;
}
