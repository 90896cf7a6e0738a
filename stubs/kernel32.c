/* Stand-in for Windows' kernel32, built as libkernel32.so beside EacService.exe, where Mono
   finds it for Lib "kernel32" and Lib "kernel32.dll". It holds only the two INI calls that
   Form1 declares, doing the INI work itself. A backslash in a file name is a path separator. */
#include <ctype.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

/* Where a key sits in the text: its value's span, and the end of its section's last line. */
struct hit { long val, val_end, sec_end; };

static char *unix_path(const char *name)
{
    char *path = strdup(name), *c;
    for (c = path; *c; c++)
        if (*c == '\\') *c = '/';
    return path;
}

/* The whole file as text, or "" when it is missing. */
static char *read_all(const char *name)
{
    char *path = unix_path(name), *text;
    FILE *f = fopen(path, "rb");
    long n = 0;
    free(path);
    if (f) { fseek(f, 0, SEEK_END); n = ftell(f); fseek(f, 0, SEEK_SET); }
    text = malloc(n + 1);
    if (f) { n = fread(text, 1, n, f); fclose(f); }
    text[n] = 0;
    return text;
}

/* Whether [s, e), spaces trimmed, is name, case aside. */
static int same(const char *s, const char *e, const char *name)
{
    while (s < e && isspace((unsigned char)*s)) s++;
    while (e > s && isspace((unsigned char)e[-1])) e--;
    return (size_t)(e - s) == strlen(name) && strncasecmp(s, name, e - s) == 0;
}

static void find(const char *text, const char *section, const char *key, struct hit *h)
{
    const char *p = text, *e, *next, *s, *q, *mark;
    int in = 0;
    h->val = h->sec_end = -1;
    while (*p) {
        e = strchr(p, '\n');
        next = e ? e + 1 : p + strlen(p);
        if (!e) e = next;
        for (s = p; s < e && isspace((unsigned char)*s); s++) ;
        for (q = e; q > s && isspace((unsigned char)q[-1]); q--) ;
        if (*s == '[') {
            mark = memchr(s, ']', q - s);
            in = mark && same(s + 1, mark, section);
        } else if (in && h->val < 0 && (mark = memchr(s, '=', q - s)) && same(s, mark, key)) {
            for (mark++; mark < q && isspace((unsigned char)*mark); mark++) ;
            h->val = mark - text;
            h->val_end = q - text;
        }
        if (in && q > s) h->sec_end = next - text;
        p = next;
    }
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *out, int size, const char *name)
{
    char *text = read_all(name);
    const char *value = def ? def : "";
    size_t n = strlen(value);
    struct hit h;
    find(text, section, key, &h);
    if (h.val >= 0) { value = text + h.val; n = h.val_end - h.val; }
    if (size <= 0) { free(text); return 0; }
    if (n > (size_t)size - 1) n = size - 1;
    memcpy(out, value, n);
    out[n] = 0;
    free(text);
    return (int)n;
}

/* Replaces the key's value, or adds the key to its section, or adds both at the end; then
   writes the file in place, all at once. */
int64_t WritePrivateProfileStringA(const char *section, const char *key, const char *value,
                                   const char *name)
{
    char *text = read_all(name), *path = unix_path(name), *out;
    size_t len = strlen(text);
    long at;
    const char *gap;
    struct hit h;
    FILE *f;
    find(text, section, key, &h);
    out = malloc(len + strlen(section) + strlen(key) + strlen(value) + 8);
    if (h.val >= 0) {
        sprintf(out, "%.*s%s%s", (int)h.val, text, value, text + h.val_end);
    } else {
        at = h.sec_end >= 0 ? h.sec_end : (long)len;
        gap = at > 0 && text[at - 1] != '\n' ? "\n" : "";
        if (h.sec_end >= 0)
            sprintf(out, "%.*s%s%s=%s\n%s", (int)at, text, gap, key, value, text + at);
        else
            sprintf(out, "%s%s[%s]\n%s=%s\n", text, gap, section, key, value);
    }
    f = fopen(path, "wb");
    if (f) { fwrite(out, 1, strlen(out), f); fclose(f); }
    free(text); free(path); free(out);
    return f != NULL;
}
