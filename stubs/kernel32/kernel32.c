/* Stand-in for kernel32.dll: the two INI calls of the program (GetPrivateProfileStringA and
 * WritePrivateProfileStringA), reading and writing plain INI files. Mapped by dllmap in App.config. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

/* Windows paths: '\' is taken as '/'. */
static char *unix_path(const char *path)
{
    char *p = strdup(path);
    for (char *c = p; *c; c++)
        if (*c == '\\') *c = '/';
    return p;
}

static char *read_file(const char *path)
{
    char *p = unix_path(path);
    FILE *f = fopen(p, "rb");
    free(p);
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    long n = ftell(f);
    fseek(f, 0, SEEK_SET);
    char *text = malloc(n + 1);
    n = (long)fread(text, 1, n, f);
    text[n] = 0;
    fclose(f);
    return text;
}

static const char *trim(const char *s, const char *end, size_t *len)
{
    while (s < end && isspace((unsigned char)*s)) s++;
    while (end > s && isspace((unsigned char)end[-1])) end--;
    *len = (size_t)(end - s);
    return s;
}

static int same(const char *a, size_t len, const char *b)
{
    return strlen(b) == len && strncasecmp(a, b, len) == 0;
}

/* Finds the key in the section. Returns the value span, and through *line_end / *section_end the
 * places where a replacement or a new key goes. */
static const char *find(const char *text, const char *section, const char *key, size_t *value_len,
                        const char **line_start, const char **line_end, const char **section_end)
{
    int in_section = 0;
    *section_end = NULL;
    for (const char *line = text; *line;) {
        const char *end = strchr(line, '\n');
        if (!end) end = line + strlen(line);
        size_t len;
        const char *s = trim(line, end, &len);
        if (len > 0 && s[0] == '[') {
            const char *close = memchr(s, ']', len);
            size_t name_len;
            const char *name = trim(s + 1, close ? close : s + len, &name_len);
            in_section = same(name, name_len, section);
            if (in_section) *section_end = *end ? end + 1 : end;
        } else if (in_section && len > 0 && s[0] != ';') {
            const char *eq = memchr(s, '=', len);
            size_t key_len;
            const char *k = eq ? trim(s, eq, &key_len) : NULL;
            if (k && same(k, key_len, key)) {
                *line_start = line;
                *line_end = end;
                return trim(eq + 1, s + len, value_len);
            }
            *section_end = *end ? end + 1 : end;
        }
        line = *end ? end + 1 : end;
    }
    return NULL;
}

/* The count returned is in characters: Mono decodes the buffer as UTF-8. */
static int utf8_chars(const char *s)
{
    int n = 0;
    for (; *s; s++)
        if (((unsigned char)*s & 0xC0) != 0x80) n++;
    return n;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def, char *buffer, int size,
                             const char *file)
{
    if (!buffer || size <= 0) return 0;
    const char *value = def ? def : "";
    size_t len = strlen(value);
    char *text = file ? read_file(file) : NULL;
    if (text && section && key) {
        const char *ls, *le, *se;
        const char *found = find(text, section, key, &len, &ls, &le, &se);
        if (found) value = found;
        else len = strlen(value);
    }
    if (len > (size_t)size - 1) len = (size_t)size - 1;
    memcpy(buffer, value, len);
    buffer[len] = 0;
    free(text);
    return utf8_chars(buffer);
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value, const char *file)
{
    if (!section || !key || !file) return 0;
    char *text = read_file(file);
    if (!text) text = strdup("");
    const char *ls = NULL, *le = NULL, *se = NULL;
    size_t len;
    const char *found = find(text, section, key, &len, &ls, &le, &se);
    char *path = unix_path(file);
    FILE *f = fopen(path, "wb");
    free(path);
    if (!f) {
        free(text);
        return 0;
    }
    if (found) {
        /* the key's line is written anew */
        fwrite(text, 1, (size_t)(ls - text), f);
        fprintf(f, "%s=%s", key, value ? value : "");
        fputs(le, f);
    } else if (se) {
        /* a new key at the end of its section */
        fwrite(text, 1, (size_t)(se - text), f);
        if (se > text && se[-1] != '\n') fputs("\r\n", f);
        fprintf(f, "%s=%s\r\n", key, value ? value : "");
        fputs(se, f);
    } else {
        /* a new section at the end of the file */
        fputs(text, f);
        if (*text && text[strlen(text) - 1] != '\n') fputs("\r\n", f);
        fprintf(f, "[%s]\r\n%s=%s\r\n", section, key, value ? value : "");
    }
    fclose(f);
    free(text);
    return 1;
}
