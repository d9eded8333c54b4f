/* Stand-in for the two INI functions of Kernel32 (a Windows DLL) that src/IniFile.vb declares.
   Built by the build (Directory.Build.targets) into libKernel32.so beside App.dll, where Mono finds it by that name.
   Windows semantics the mod relies on: default returned when the section or key is missing,
   sections and keys matched without case, created on write, value cut to the buffer size. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

/* Mono hands VB's ByVal String arguments of a Declare over as VBByRefStr and, after the call,
   copies each one back from as many bytes as the string has characters, which fails for text with
   non-ASCII characters. Such a text is therefore replaced in its buffer by an ASCII alias of the
   same length (bytes 1 to 31) that later calls map back to the text. */
#define MAXALIAS 4096
static char *alias_text[MAXALIAS], *alias_name[MAXALIAS];
static int alias_count, alias_per_length[64];

static const char *unalias(const char *s)
{
    int i;
    for (i = 0; s && i < alias_count; i++)
        if (strcmp(alias_name[i], s) == 0) return alias_text[i];
    return s;
}

static void alias(char *buf)
{
    int i, n = 0, k;
    const char *p;
    if (!buf) return;
    for (p = buf; *p; p++) if ((*p & 0xC0) != 0x80) n++;
    if (n == (int)strlen(buf)) return;
    for (i = 0; i < alias_count; i++)
        if (strcmp(alias_text[i], buf) == 0) { memcpy(buf, alias_name[i], n); return; }
    if (alias_count == MAXALIAS || n >= 64) return;
    alias_text[alias_count] = strdup(buf);
    alias_name[alias_count] = calloc(n + 1, 1);
    for (k = alias_per_length[n]++, i = 0; i < n; i++, k /= 31) alias_name[alias_count][i] = (char)(1 + k % 31);
    memcpy(buf, alias_name[alias_count++], n);
}

static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

static char *load(const char *path, long *len)
{
    FILE *f = fopen(path, "rb");
    char *buf;
    if (!f) { *len = 0; return calloc(1, 1); }
    fseek(f, 0, SEEK_END);
    *len = ftell(f);
    fseek(f, 0, SEEK_SET);
    buf = malloc(*len + 1);
    *len = (long)fread(buf, 1, *len, f);
    buf[*len] = 0;
    fclose(f);
    return buf;
}

/* Finds the line of `key` in `section`: sets start and end to that line (or, for a missing key,
   both to where it would be appended) and returns 2 when the key is there, 1 when only the
   section is, 0 when neither is (then *start = *end = end of text). */
static int find(const char *text, long len, const char *section, const char *key, long *start, long *end, long *valpos)
{
    long pos = 0, after = -1;
    int in = 0;
    *start = *end = len;
    while (pos < len) {
        long eol = pos;
        char line[4096], *t;
        size_t n;
        while (eol < len && text[eol] != '\n') eol++;
        n = (size_t)(eol - pos) < sizeof line - 1 ? (size_t)(eol - pos) : sizeof line - 1;
        memcpy(line, text + pos, n);
        line[n] = 0;
        t = trim(line);
        if (*t == '[') {
            char *close = strchr(t, ']');
            if (in) break;
            if (close) { *close = 0; in = strcasecmp(trim(t + 1), section) == 0; }
            if (in) after = eol < len ? eol + 1 : len;
        } else if (in && *t && *t != ';') {
            char *eq = strchr(t, '=');
            after = eol < len ? eol + 1 : len;
            if (eq) {
                *eq = 0;
                if (strcasecmp(trim(t), key) == 0) {
                    *start = pos;
                    *end = after;
                    *valpos = pos + (strchr(text + pos, '=') - (text + pos)) + 1;
                    return 2;
                }
            }
        }
        pos = eol + 1;
    }
    if (after < 0) return 0;
    *start = *end = after;
    return 1;
}

static int get(const char *section, const char *key, const char *def, char *out, int size, const char *path)
{
    long len, start, end, valpos;
    char *text = load(path, &len), value[4096];
    const char *src = def ? def : "";
    if (size <= 0) { free(text); return 0; }
    if (section && key && find(text, len, section, key, &start, &end, &valpos) == 2) {
        long n = end - valpos;
        if (n > (long)sizeof value - 1) n = sizeof value - 1;
        memcpy(value, text + valpos, n);
        value[n] = 0;
        src = trim(value);
    }
    strncpy(out, src, size - 1);
    out[size - 1] = 0;
    free(text);
    return (int)strlen(out);
}

static int put(const char *section, const char *key, const char *value, const char *path)
{
    long len, start, end, valpos;
    char *text, *line;
    int found;
    FILE *f;
    if (!section || !key) return 0;
    text = load(path, &len);
    found = find(text, len, section, key, &start, &end, &valpos);
    line = malloc(strlen(section) + strlen(key) + (value ? strlen(value) : 0) + 16);
    if (!value) line[0] = 0;
    else if (found) sprintf(line, "%s=%s\n", key, value);
    else sprintf(line, "%s[%s]\n%s=%s\n", len > 0 && text[len - 1] != '\n' ? "\n" : "", section, key, value);
    /* a key on the file's last line without a newline: keep one before what follows */
    if (found == 1 && start > 0 && text[start - 1] != '\n') { memmove(line + 1, line, strlen(line) + 1); line[0] = '\n'; }
    f = fopen(path, "wb");
    if (!f) { free(text); free(line); return 0; }
    fwrite(text, 1, start, f);
    fputs(line, f);
    fwrite(text + end, 1, len - end, f);
    fclose(f);
    free(text);
    free(line);
    return 1;
}

int GetPrivateProfileString(char *section, char *key, char *def, char *out, int size, char *path)
{
    int n = get(unalias(section), unalias(key), unalias(def), out, size, unalias(path));
    alias(section); alias(key); alias(def); alias(path);
    return n;
}

int WritePrivateProfileString(char *section, char *key, char *value, char *path)
{
    int ok = put(unalias(section), unalias(key), unalias(value), unalias(path));
    alias(section); alias(key); alias(value); alias(path);
    return ok;
}
