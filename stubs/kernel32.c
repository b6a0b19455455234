/* Stand-in for the two calls of kernel32, the Windows system library, that Module1 declares:
 * GetPrivateProfileStringA and WritePrivateProfileStringA, reading and writing ini files
 * ([section] lines, key=value lines). Names match without regard to case, as on Windows.
 * The path comes with "\" between folders. */
#include <ctype.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static void unix_path(const char *name, char *path, size_t size)
{
    size_t i;
    for (i = 0; name[i] && i < size - 1; i++)
        path[i] = name[i] == '\\' ? '/' : name[i];
    path[i] = '\0';
}

/* The whole file, or an empty text where there is none. */
static char *slurp(const char *path, size_t *len)
{
    FILE *f = fopen(path, "rb");
    long size = 0;
    char *text;
    if (f && fseek(f, 0, SEEK_END) == 0 && (size = ftell(f)) > 0)
        fseek(f, 0, SEEK_SET);
    else
        size = 0;
    text = malloc(size + 1);
    *len = size ? fread(text, 1, size, f) : 0;
    if (f)
        fclose(f);
    return text;
}

static const char *trim_start(const char *s, const char *end)
{
    while (s < end && isspace((unsigned char)*s))
        s++;
    return s;
}

static const char *trim_end(const char *s, const char *end)
{
    while (end > s && isspace((unsigned char)end[-1]))
        end--;
    return end;
}

static int same(const char *s, const char *end, const char *name)
{
    size_t n = strlen(name);
    return (size_t)(end - s) == n && strncasecmp(s, name, n) == 0;
}

/* Finds key in section. Where it stands, *line and *line_end span its line without the line
 * break and 1 is returned. Else *insert is the end of the section's last key line (or of its
 * header), or NULL where there is no such section. */
static int find_key(const char *text, size_t len, const char *section, const char *key,
                    const char **line, const char **line_end, const char **insert)
{
    const char *p = text, *end = text + len;
    int in_section = 0;
    *insert = NULL;
    while (p < end) {
        const char *eol = memchr(p, '\n', end - p);
        const char *next = eol ? eol + 1 : end;
        const char *s = trim_start(p, next), *e = trim_end(s, next);
        if (s < e && *s == '[') {
            const char *close = memchr(s, ']', e - s);
            in_section = close && same(trim_start(s + 1, close), trim_end(s + 1, close), section);
            if (in_section)
                *insert = next;
        } else if (in_section && s < e) {
            const char *eq = memchr(s, '=', e - s);
            if (eq && same(s, trim_end(s, eq), key)) {
                *line = p;
                *line_end = eol && eol > p && eol[-1] == '\r' ? eol - 1 : eol ? eol : end;
                return 1;
            }
            *insert = next;
        }
        p = next;
    }
    return 0;
}

uint32_t GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                                  char *buffer, uint32_t size, const char *name)
{
    char path[4096];
    size_t len, n;
    const char *line, *line_end, *insert, *value, *value_end;
    char *text;
    if (size == 0)
        return 0;
    unix_path(name, path, sizeof path);
    text = slurp(path, &len);
    if (find_key(text, len, section, key, &line, &line_end, &insert)) {
        value = trim_start(memchr(line, '=', line_end - line) + 1, line_end);
        value_end = trim_end(value, line_end);
    } else {
        value = def ? def : "";
        value_end = value + strlen(value);
    }
    n = (size_t)(value_end - value) < size - 1 ? (size_t)(value_end - value) : size - 1;
    memcpy(buffer, value, n);
    buffer[n] = '\0';
    free(text);
    return (uint32_t)n;
}

/* WritePrivateProfileString's Declare passes each String as a VB ByRef string, which Mono reads
 * back after the call as many bytes of its UTF-8 buffer as the string has UTF-16 characters; a
 * cut through a character throws. So the buffer keeps the whole characters within that count,
 * and spaces fill the rest. */
static void give_back(char *s)
{
    size_t n = strlen(s), chars = 0, i = 0, len;
    for (len = 0; len < n; len++)
        chars += ((s[len] & 0xC0) != 0x80) + ((s[len] & 0xF8) == 0xF0);
    while (i < chars && i + (len = (s[i] & 0x80) == 0 ? 1 : (s[i] & 0xE0) == 0xC0 ? 2
                                   : (s[i] & 0xF0) == 0xE0 ? 3 : 4) <= chars)
        i += len;
    memset(s + i, ' ', chars - i);
}

static int write_key(const char *section, const char *key, const char *value, const char *name)
{
    char path[4096];
    size_t len;
    const char *line, *line_end, *insert, *rest;
    char *text;
    FILE *f;
    unix_path(name, path, sizeof path);
    text = slurp(path, &len);
    f = fopen(path, "wb");
    if (!f) {
        free(text);
        return 0;
    }
    if (find_key(text, len, section, key, &line, &line_end, &insert)) {
        fwrite(text, 1, line - text, f);
        fprintf(f, "%s=%s", key, value);
        rest = line_end;
    } else {
        rest = insert ? insert : text + len;
        fwrite(text, 1, rest - text, f);
        if (rest > text && rest[-1] != '\n')
            fputs("\r\n", f);
        if (!insert)
            fprintf(f, "[%s]\r\n", section);
        fprintf(f, "%s=%s\r\n", key, value);
    }
    fwrite(rest, 1, text + len - rest, f);
    fclose(f);
    free(text);
    return 1;
}

int WritePrivateProfileStringA(char *section, char *key, char *value, char *name)
{
    int written = write_key(section, key, value, name);
    give_back(section);
    give_back(key);
    give_back(value);
    give_back(name);
    return written;
}
