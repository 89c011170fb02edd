/* Stand-in for kernel32.dll's GetPrivateProfileString and WritePrivateProfileString (plain INI files), for Mono. */
/* Mono passes the strings of the Declare Auto statements as UTF-8; paths come in Windows form, "\" is the separator. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static char *unix_path(const char *win)
{
    char *p = strdup(win), *c;
    for (c = p; *c; c++)
        if (*c == '\\') *c = '/';
    return p;
}

/* Whole file, NUL-terminated; "" when it cannot be read. */
static char *read_all(const char *path, size_t *len)
{
    char *p = unix_path(path), *buf;
    FILE *f = fopen(p, "rb");
    long n = 0;
    free(p);
    if (f && fseek(f, 0, SEEK_END) == 0) n = ftell(f), rewind(f);
    buf = calloc(n > 0 ? n + 1 : 1, 1);
    if (f && n > 0) n = fread(buf, 1, n, f);
    if (f) fclose(f);
    *len = n > 0 ? n : 0;
    return buf;
}

static const char *trim(const char *s, const char *end, size_t *n)
{
    while (s < end && isspace((unsigned char)*s)) s++;
    while (end > s && isspace((unsigned char)end[-1])) end--;
    *n = end - s;
    return s;
}

static int same(const char *s, size_t n, const char *name)
{
    return n == strlen(name) && strncasecmp(s, name, n) == 0;
}

/* Finds key in section of text. On return *sec_end is where the section's last non-blank line ends
   (or NULL without the section); the result is the start of the key's line, *val its trimmed value. */
static char *find(char *text, const char *section, const char *key, char **sec_end, char **line_end,
                  const char **val, size_t *vlen)
{
    char *line = text, *next;
    int in = 0;
    *sec_end = NULL;
    for (; *line; line = next) {
        const char *t, *eq, *k;
        size_t n, kn;
        next = line + strcspn(line, "\n");
        if (*next) next++;
        t = trim(line, next, &n);
        if (n && *t == '[') {
            const char *close = memchr(t, ']', n);
            size_t sn;
            const char *s = close ? trim(t + 1, close, &sn) : NULL;
            in = s && same(s, sn, section);
            if (in) *sec_end = next;
            continue;
        }
        if (!in || !n) continue;
        *sec_end = next;
        eq = memchr(t, '=', n);
        if (eq && (k = trim(t, eq, &kn), same(k, kn, key))) {
            *val = trim(eq + 1, next, vlen);
            *line_end = next;
            return line;
        }
    }
    return NULL;
}

/* Copies the value (or lpDefault) into the caller's buffer of nSize characters and returns the
   number of characters copied, without the terminator. */
int GetPrivateProfileString(const char *lpAppName, const char *lpKeyName, const char *lpDefault,
                            char *lpReturnedString, int nSize, const char *lpFileName)
{
    size_t len, n, i;
    char *text, *sec_end, *line_end;
    const char *val = NULL;
    int chars = 0;
    if (!lpReturnedString || nSize <= 0) return 0;
    text = read_all(lpFileName, &len);
    if (!lpAppName || !lpKeyName || !find(text, lpAppName, lpKeyName, &sec_end, &line_end, &val, &n)) {
        val = lpDefault ? lpDefault : "";
        trim(val, val + strlen(val), &n);
    }
    if (n > (size_t)nSize - 1) {
        n = nSize - 1;
        while (n && ((unsigned char)val[n] & 0xC0) == 0x80) n--;
    }
    memcpy(lpReturnedString, val, n);
    lpReturnedString[n] = 0;
    free(text);
    /* The length in UTF-16 characters, as the managed string holds the text. */
    for (i = 0; i < n; i++) {
        unsigned char c = lpReturnedString[i];
        if ((c & 0xC0) != 0x80) chars += c >= 0xF0 ? 2 : 1;
    }
    return chars;
}

/* Sets key=value in section, adding the key, the section or the file when missing; 0 on failure. */
int WritePrivateProfileString(const char *lpAppName, const char *lpKeyName, const char *lpString,
                              const char *lpFileName)
{
    size_t len, n;
    char *text, *sec_end, *line_end, *line, *path;
    const char *val;
    FILE *f;
    if (!lpAppName || !lpKeyName || !lpString) return 0;
    text = read_all(lpFileName, &len);
    line = find(text, lpAppName, lpKeyName, &sec_end, &line_end, &val, &n);
    path = unix_path(lpFileName);
    f = fopen(path, "wb");
    free(path);
    if (!f) {
        free(text);
        return 0;
    }
    if (line) {
        fwrite(text, 1, line - text, f);
        fprintf(f, "%s=%s\r\n", lpKeyName, lpString);
        fputs(line_end, f);
    } else if (sec_end) {
        fwrite(text, 1, sec_end - text, f);
        if (sec_end > text && sec_end[-1] != '\n') fputs("\r\n", f);
        fprintf(f, "%s=%s\r\n", lpKeyName, lpString);
        fputs(sec_end, f);
    } else {
        fputs(text, f);
        if (len && text[len - 1] != '\n') fputs("\r\n", f);
        fprintf(f, "[%s]\r\n%s=%s\r\n", lpAppName, lpKeyName, lpString);
    }
    free(text);
    return fclose(f) == 0;
}
