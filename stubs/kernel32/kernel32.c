/*
 * Stand-in for the settings-file (INI) functions of the Windows DLL kernel32, for Mono on Linux.
 * Mono loads it as libkernel32.so from the folder of the program. It does the real work on real
 * files: GetPrivateProfileString, GetPrivateProfileSection and WritePrivateProfileString, in their
 * A and W names alike, since Mono hands every string over as UTF-8.
 *
 * Names of sections and keys match without regard to case, trimmed. A file that starts with the
 * UTF-16LE byte order mark is read and written back as UTF-16LE; any other file is UTF-8 text.
 * The code's backslashes in file names are taken as slashes. Counts are in characters.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

typedef struct {
    char **lines;
    int count;
    int utf16;
    int bom8;
    const char *eol;
} Ini;

static char *dup_range(const char *s, size_t n)
{
    char *d = malloc(n + 1);
    memcpy(d, s, n);
    d[n] = 0;
    return d;
}

static void add_line(Ini *ini, int at, char *line)
{
    ini->lines = realloc(ini->lines, sizeof(char *) * (ini->count + 1));
    memmove(ini->lines + at + 1, ini->lines + at, sizeof(char *) * (ini->count - at));
    ini->lines[at] = line;
    ini->count++;
}

static void remove_lines(Ini *ini, int from, int to)
{
    for (int i = from; i < to; i++)
        free(ini->lines[i]);
    memmove(ini->lines + from, ini->lines + to, sizeof(char *) * (ini->count - to));
    ini->count -= to - from;
}

static void free_ini(Ini *ini)
{
    remove_lines(ini, 0, ini->count);
    free(ini->lines);
}

static char *file_name(const char *name)
{
    char *p = strdup(name);
    for (char *c = p; *c; c++)
        if (*c == '\\')
            *c = '/';
    return p;
}

/* UTF-16LE bytes to UTF-8, surrogate pairs included. */
static char *utf16_to_utf8(const unsigned char *s, size_t n, size_t *out_len)
{
    char *out = malloc(n * 2 + 1);
    size_t o = 0;
    for (size_t i = 0; i + 1 < n; i += 2) {
        unsigned long c = s[i] | (s[i + 1] << 8);
        if (c >= 0xD800 && c < 0xDC00 && i + 3 < n) {
            unsigned long c2 = s[i + 2] | (s[i + 3] << 8);
            c = 0x10000 + ((c - 0xD800) << 10) + (c2 - 0xDC00);
            i += 2;
        }
        if (c < 0x80) {
            out[o++] = (char)c;
        } else if (c < 0x800) {
            out[o++] = (char)(0xC0 | (c >> 6));
            out[o++] = (char)(0x80 | (c & 0x3F));
        } else if (c < 0x10000) {
            out[o++] = (char)(0xE0 | (c >> 12));
            out[o++] = (char)(0x80 | ((c >> 6) & 0x3F));
            out[o++] = (char)(0x80 | (c & 0x3F));
        } else {
            out[o++] = (char)(0xF0 | (c >> 18));
            out[o++] = (char)(0x80 | ((c >> 12) & 0x3F));
            out[o++] = (char)(0x80 | ((c >> 6) & 0x3F));
            out[o++] = (char)(0x80 | (c & 0x3F));
        }
    }
    *out_len = o;
    return out;
}

static void put_utf16(FILE *f, const char *s)
{
    const unsigned char *u = (const unsigned char *)s;
    while (*u) {
        unsigned long c;
        if (*u < 0x80) {
            c = *u++;
        } else if ((*u & 0xE0) == 0xC0) {
            c = ((u[0] & 0x1F) << 6) | (u[1] & 0x3F);
            u += 2;
        } else if ((*u & 0xF0) == 0xE0) {
            c = ((u[0] & 0x0F) << 12) | ((u[1] & 0x3F) << 6) | (u[2] & 0x3F);
            u += 3;
        } else {
            c = ((u[0] & 0x07) << 18) | ((u[1] & 0x3F) << 12) | ((u[2] & 0x3F) << 6) | (u[3] & 0x3F);
            u += 4;
        }
        if (c >= 0x10000) {
            c -= 0x10000;
            unsigned long hi = 0xD800 + (c >> 10), lo = 0xDC00 + (c & 0x3FF);
            fputc(hi & 0xFF, f); fputc(hi >> 8, f);
            fputc(lo & 0xFF, f); fputc(lo >> 8, f);
        } else {
            fputc(c & 0xFF, f); fputc(c >> 8, f);
        }
    }
}

/* Reads the file into lines; a missing file gives no lines and returns 0. */
static int load(const char *name, Ini *ini)
{
    memset(ini, 0, sizeof(*ini));
    ini->eol = "\r\n";
    char *path = file_name(name);
    FILE *f = fopen(path, "rb");
    free(path);
    if (!f)
        return 0;
    fseek(f, 0, SEEK_END);
    long size = ftell(f);
    fseek(f, 0, SEEK_SET);
    unsigned char *raw = malloc(size + 1);
    size_t n = fread(raw, 1, size, f);
    fclose(f);
    char *text;
    size_t len;
    if (n >= 2 && raw[0] == 0xFF && raw[1] == 0xFE) {
        ini->utf16 = 1;
        text = utf16_to_utf8(raw + 2, n - 2, &len);
        free(raw);
    } else {
        if (n >= 3 && raw[0] == 0xEF && raw[1] == 0xBB && raw[2] == 0xBF) {
            ini->bom8 = 1;
            memmove(raw, raw + 3, n - 3);
            n -= 3;
        }
        text = (char *)raw;
        len = n;
    }
    int crlf = 0, lf = 0;
    size_t start = 0;
    for (size_t i = 0; i <= len; i++) {
        if (i == len || text[i] == '\n') {
            size_t end = i;
            if (i < len) {
                lf = 1;
                if (end > start && text[end - 1] == '\r') {
                    crlf = 1;
                    end--;
                }
            }
            if (i < len || end > start)
                add_line(ini, ini->count, dup_range(text + start, end - start));
            start = i + 1;
        }
    }
    if (lf && !crlf)
        ini->eol = "\n";
    free(text);
    return 1;
}

static int save(const char *name, Ini *ini)
{
    char *path = file_name(name);
    FILE *f = fopen(path, "wb");
    free(path);
    if (!f)
        return 0;
    if (ini->utf16) {
        fputc(0xFF, f);
        fputc(0xFE, f);
    } else if (ini->bom8) {
        fputs("\xEF\xBB\xBF", f);
    }
    for (int i = 0; i < ini->count; i++) {
        if (ini->utf16) {
            put_utf16(f, ini->lines[i]);
            put_utf16(f, ini->eol);
        } else {
            fputs(ini->lines[i], f);
            fputs(ini->eol, f);
        }
    }
    return fclose(f) == 0;
}

/* The trimmed text from s to e, as a new string. */
static char *trimmed(const char *s, const char *e)
{
    while (s < e && (*s == ' ' || *s == '\t'))
        s++;
    while (e > s && (e[-1] == ' ' || e[-1] == '\t' || e[-1] == '\r'))
        e--;
    return dup_range(s, e - s);
}

static int same_name(const char *a, const char *b)
{
    char *ta = trimmed(a, a + strlen(a)), *tb = trimmed(b, b + strlen(b));
    int same = strcasecmp(ta, tb) == 0;
    free(ta);
    free(tb);
    return same;
}

/* The section name of a header line "[name]", or NULL. */
static char *header_name(const char *line)
{
    char *t = trimmed(line, line + strlen(line));
    char *close = strchr(t, ']');
    char *name = NULL;
    if (t[0] == '[' && close)
        name = trimmed(t + 1, close);
    free(t);
    return name;
}

/* The key of a line "key=value", or NULL for comments and other lines. */
static char *key_name(const char *line)
{
    const char *eq = strchr(line, '=');
    char *t = trimmed(line, line + strlen(line));
    char *key = NULL;
    if (eq && t[0] != ';' && t[0] != '[')
        key = trimmed(line, eq);
    free(t);
    return key;
}

static int is_blank(const char *line)
{
    while (*line == ' ' || *line == '\t')
        line++;
    return *line == 0;
}

/* The header line of the section, or -1; *end is the line after its last line. */
static int find_section(Ini *ini, const char *section, int *end)
{
    int at = -1;
    for (int i = 0; i < ini->count; i++) {
        char *name = header_name(ini->lines[i]);
        if (name) {
            int same = same_name(name, section);
            free(name);
            if (at >= 0) {
                *end = i;
                return at;
            }
            if (same)
                at = i;
        }
    }
    *end = ini->count;
    return at;
}

static int find_key(Ini *ini, int from, int to, const char *key)
{
    for (int i = from; i < to; i++) {
        char *name = key_name(ini->lines[i]);
        int same = name && same_name(name, key);
        free(name);
        if (same)
            return i;
    }
    return -1;
}

static int utf8_chars(const char *s, size_t n)
{
    int chars = 0;
    for (size_t i = 0; i < n; i++)
        if (((unsigned char)s[i] & 0xC0) != 0x80)
            chars++;
    return chars;
}

/* The bytes of s that fit into room bytes without cutting a character. */
static size_t fitting(const char *s, size_t room)
{
    size_t n = strlen(s);
    if (n <= room)
        return n;
    while (room > 0 && ((unsigned char)s[room] & 0xC0) == 0x80)
        room--;
    return room;
}

/* One value, cut to the buffer, ended by a null; returns its characters. */
static int copy_value(const char *value, char *buffer, int size)
{
    if (size <= 0)
        return 0;
    size_t n = fitting(value, (size_t)size - 1);
    memcpy(buffer, value, n);
    buffer[n] = 0;
    return utf8_chars(buffer, n);
}

/* Each entry ended by a null, then one more null; returns the characters without the last. */
static int copy_list(char **entries, int count, char *buffer, int size)
{
    size_t used = 0;
    if (size < 2) {
        if (size == 1)
            buffer[0] = 0;
        return 0;
    }
    for (int i = 0; i < count; i++) {
        size_t n = fitting(entries[i], (size_t)size - 2 - used);
        memcpy(buffer + used, entries[i], n);
        used += n;
        buffer[used++] = 0;
        if (n < strlen(entries[i]))
            break;
    }
    buffer[used] = 0;
    return utf8_chars(buffer, used);
}

static int read_string(const char *section, const char *key, const char *def, char *buffer, int size, const char *file)
{
    Ini ini;
    char **entries = NULL;
    int count = 0, result;
    if (!load(file, &ini) && section && key) {
        free_ini(&ini);
        return copy_value(def ? def : "", buffer, size);
    }
    int end, at = section ? find_section(&ini, section, &end) : -1;
    if (!section) {
        for (int i = 0; i < ini.count; i++) {
            char *name = header_name(ini.lines[i]);
            if (name) {
                entries = realloc(entries, sizeof(char *) * (count + 1));
                entries[count++] = name;
            }
        }
    } else if (!key) {
        for (int i = at + 1; at >= 0 && i < end; i++) {
            char *name = key_name(ini.lines[i]);
            if (name) {
                entries = realloc(entries, sizeof(char *) * (count + 1));
                entries[count++] = name;
            }
        }
    } else {
        int k = at >= 0 ? find_key(&ini, at + 1, end, key) : -1;
        if (k < 0) {
            result = copy_value(def ? def : "", buffer, size);
        } else {
            const char *line = ini.lines[k];
            char *value = trimmed(strchr(line, '=') + 1, line + strlen(line));
            result = copy_value(value, buffer, size);
            free(value);
        }
        free_ini(&ini);
        return result;
    }
    result = copy_list(entries, count, buffer, size);
    for (int i = 0; i < count; i++)
        free(entries[i]);
    free(entries);
    free_ini(&ini);
    return result;
}

static int read_section(const char *section, char *buffer, int size, const char *file)
{
    Ini ini;
    load(file, &ini);
    int end, at = find_section(&ini, section ? section : "", &end);
    char **entries = malloc(sizeof(char *) * (ini.count + 1));
    int count = 0;
    for (int i = at + 1; at >= 0 && i < end; i++)
        if (!is_blank(ini.lines[i]))
            entries[count++] = trimmed(ini.lines[i], ini.lines[i] + strlen(ini.lines[i]));
    int result = copy_list(entries, count, buffer, size);
    for (int i = 0; i < count; i++)
        free(entries[i]);
    free(entries);
    free_ini(&ini);
    return result;
}

/* A null value deletes the key, a null key the section; returns nonzero on success. */
static int write_string(const char *section, const char *key, const char *value, const char *file)
{
    Ini ini;
    if (!section)
        return 0;
    int exists = load(file, &ini);
    int end, at = find_section(&ini, section, &end);
    if (!key || !value) {
        if (!exists || at < 0) {
            free_ini(&ini);
            return 1;
        }
        if (!key) {
            remove_lines(&ini, at, end);
        } else {
            int k = find_key(&ini, at + 1, end, key);
            if (k >= 0)
                remove_lines(&ini, k, k + 1);
        }
    } else {
        char *name = trimmed(key, key + strlen(key));
        char *line = malloc(strlen(name) + strlen(value) + 2);
        sprintf(line, "%s=%s", name, value);
        free(name);
        if (at < 0) {
            char *title = trimmed(section, section + strlen(section));
            char *header = malloc(strlen(title) + 3);
            sprintf(header, "[%s]", title);
            free(title);
            add_line(&ini, ini.count, header);
            add_line(&ini, ini.count, line);
        } else {
            int k = find_key(&ini, at + 1, end, key);
            if (k >= 0) {
                free(ini.lines[k]);
                ini.lines[k] = line;
            } else {
                int last = end;
                while (last > at + 1 && is_blank(ini.lines[last - 1]))
                    last--;
                add_line(&ini, last, line);
            }
        }
    }
    int ok = save(file, &ini);
    free_ini(&ini);
    return ok;
}

int GetPrivateProfileStringA(const char *s, const char *k, const char *d, char *r, int n, const char *f) { return read_string(s, k, d, r, n, f); }
int GetPrivateProfileStringW(const char *s, const char *k, const char *d, char *r, int n, const char *f) { return read_string(s, k, d, r, n, f); }
int GetPrivateProfileSectionA(const char *s, char *r, int n, const char *f) { return read_section(s, r, n, f); }
int GetPrivateProfileSectionW(const char *s, char *r, int n, const char *f) { return read_section(s, r, n, f); }
int WritePrivateProfileStringA(const char *s, const char *k, const char *v, const char *f) { return write_string(s, k, v, f); }
int WritePrivateProfileStringW(const char *s, const char *k, const char *v, const char *f) { return write_string(s, k, v, f); }
