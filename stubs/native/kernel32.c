/* Stand-in for the Windows kernel32.dll entry points this project calls: not Windows.
 * GetPrivateProfileStringA and GetPrivateProfileSectionNamesA read the INI file for real, with
 * the Windows rules: names match without regard to case, blanks around names and values are
 * dropped, a value in matching quotes loses them, a missing key gives the default, a NULL
 * section lists the section names and a NULL key lists the keys, and a text too long for the
 * buffer is cut. Under Mono, "A" strings are UTF-8: a file that is not UTF-8 is read as
 * Windows-1252 (the ANSI code page of the files' authors) and handed back in UTF-8; a UTF-8
 * or UTF-16 byte-order mark is honoured. A path written with backslashes (or a drive letter)
 * is also tried with slashes. GetUserDefaultLCID gives the locale id of the user's locale
 * (LC_ALL / LC_NUMERIC / LANG), en-US when it is C or POSIX.
 * Built by build.sh into libkernel32.so, which Mono finds for "kernel32.dll". */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

/* ---- reading the file into UTF-8 text ---- */

static const uint16_t cp1252[32] = {
    0x20AC, 0x0081, 0x201A, 0x0192, 0x201E, 0x2026, 0x2020, 0x2021, 0x02C6, 0x2030, 0x0160, 0x2039, 0x0152, 0x008D, 0x017D, 0x008F,
    0x0090, 0x2018, 0x2019, 0x201C, 0x201D, 0x2022, 0x2013, 0x2014, 0x02DC, 0x2122, 0x0161, 0x203A, 0x0153, 0x009D, 0x017E, 0x0178};

static size_t put_utf8(char *out, uint32_t c)
{
    if (c < 0x80) { out[0] = (char)c; return 1; }
    if (c < 0x800) { out[0] = (char)(0xC0 | (c >> 6)); out[1] = (char)(0x80 | (c & 0x3F)); return 2; }
    if (c < 0x10000) { out[0] = (char)(0xE0 | (c >> 12)); out[1] = (char)(0x80 | ((c >> 6) & 0x3F)); out[2] = (char)(0x80 | (c & 0x3F)); return 3; }
    out[0] = (char)(0xF0 | (c >> 18)); out[1] = (char)(0x80 | ((c >> 12) & 0x3F)); out[2] = (char)(0x80 | ((c >> 6) & 0x3F)); out[3] = (char)(0x80 | (c & 0x3F));
    return 4;
}

static int valid_utf8(const unsigned char *s, size_t n)
{
    for (size_t i = 0; i < n;) {
        unsigned char c = s[i];
        size_t more = c < 0x80 ? 0 : (c & 0xE0) == 0xC0 ? 1 : (c & 0xF0) == 0xE0 ? 2 : (c & 0xF8) == 0xF0 ? 3 : 4;
        if (more == 4) return 0;
        for (size_t k = 1; k <= more; k++)
            if (i + k >= n || (s[i + k] & 0xC0) != 0x80) return 0;
        i += more + 1;
    }
    return 1;
}

static FILE *open_ini(const char *name)
{
    FILE *f = fopen(name, "rb");
    if (f != NULL || strchr(name, '\\') == NULL) return f;
    char *unix_name = strdup(name);
    if (unix_name == NULL) return NULL;
    for (char *p = unix_name; *p; p++)
        if (*p == '\\') *p = '/';
    char *start = unix_name;
    if (isalpha((unsigned char)start[0]) && start[1] == ':') start += 2;
    f = fopen(start, "rb");
    free(unix_name);
    return f;
}

/* The whole file as NUL-terminated UTF-8, or NULL when it cannot be read. */
static char *read_ini(const char *name)
{
    if (name == NULL) return NULL;
    FILE *f = open_ini(name);
    if (f == NULL) return NULL;
    size_t cap = 4096, n = 0;
    unsigned char *raw = malloc(cap);
    size_t got;
    while (raw != NULL && (got = fread(raw + n, 1, cap - n, f)) > 0) {
        n += got;
        if (n == cap) { unsigned char *bigger = realloc(raw, cap *= 2); if (bigger == NULL) { free(raw); raw = NULL; } else raw = bigger; }
    }
    fclose(f);
    if (raw == NULL) return NULL;
    char *text = malloc(n * 3 + 1), *out = text;
    if (text == NULL) { free(raw); return NULL; }
    if (n >= 2 && raw[0] == 0xFF && raw[1] == 0xFE) {                 /* UTF-16 LE */
        for (size_t i = 2; i + 1 < n; i += 2) {
            uint32_t c = raw[i] | (raw[i + 1] << 8);
            if (c >= 0xD800 && c < 0xDC00 && i + 3 < n) {
                uint32_t low = raw[i + 2] | (raw[i + 3] << 8);
                c = 0x10000 + ((c - 0xD800) << 10) + (low - 0xDC00);
                i += 2;
            }
            out += put_utf8(out, c);
        }
    } else if (n >= 3 && raw[0] == 0xEF && raw[1] == 0xBB && raw[2] == 0xBF) {
        memcpy(out, raw + 3, n - 3);
        out += n - 3;
    } else if (valid_utf8(raw, n)) {
        memcpy(out, raw, n);
        out += n;
    } else {                                                          /* Windows-1252 */
        for (size_t i = 0; i < n; i++)
            out += put_utf8(out, raw[i] >= 0x80 && raw[i] < 0xA0 ? cp1252[raw[i] - 0x80] : raw[i]);
    }
    *out = 0;
    free(raw);
    return text;
}

/* ---- walking the lines ---- */

static char *trim(char *s, char *end)
{
    while (s < end && isspace((unsigned char)*s)) s++;
    while (end > s && isspace((unsigned char)end[-1])) end--;
    *end = 0;
    return s;
}

typedef struct { char *section; char *key; char *value; } entry;

/* Splits the text in place into entries; a section header gives an entry with key NULL. */
static size_t parse(char *text, entry **entries)
{
    size_t count = 0, cap = 64;
    entry *list = malloc(cap * sizeof(entry));
    char *section = NULL;
    char *line = text;
    while (list != NULL && line != NULL && *line) {
        char *next = strchr(line, '\n');
        char *end = next != NULL ? next : line + strlen(line);
        if (next != NULL) next++;
        char *s = trim(line, end);
        line = next;
        if (*s == 0 || *s == ';') continue;
        if (count == cap) { entry *bigger = realloc(list, (cap *= 2) * sizeof(entry)); if (bigger == NULL) break; list = bigger; }
        if (*s == '[') {
            char *close = strchr(s + 1, ']');
            section = trim(s + 1, close != NULL ? close : s + strlen(s));
            list[count++] = (entry){section, NULL, NULL};
        } else if (section != NULL) {
            char *equal = strchr(s, '=');
            char *value = "";
            if (equal != NULL) {
                value = trim(equal + 1, equal + 1 + strlen(equal + 1));
                size_t len = strlen(value);
                if (len >= 2 && (value[0] == '"' || value[0] == '\'') && value[len - 1] == value[0]) {
                    value[len - 1] = 0;
                    value++;
                }
                *equal = 0;
                s = trim(s, equal);
            }
            list[count++] = (entry){section, s, value};
        }
    }
    *entries = list;
    return list != NULL ? count : 0;
}

/* Copies one string, cut to the buffer; returns the characters copied (without the NUL). */
static uint32_t copy_value(const char *value, char *buffer, uint32_t size)
{
    if (buffer == NULL || size == 0) return 0;
    size_t len = strlen(value);
    if (len > size - 1) len = size - 1;
    memcpy(buffer, value, len);
    buffer[len] = 0;
    return (uint32_t)len;
}

/* Appends names as a double-NUL-terminated list; when cut, returns size - 2 as Windows does. */
typedef struct { char *buffer; uint32_t size; uint32_t used; int full; } name_list;

static void add_name(name_list *list, const char *name)
{
    if (list->full) return;
    size_t len = strlen(name);
    if (list->size < 2 || list->used + len + 2 > list->size) {
        if (list->size >= 2) {
            size_t room = list->size - 2 - list->used;
            memcpy(list->buffer + list->used, name, room);
            list->used = list->size - 2;
            list->buffer[list->used] = 0;
            list->buffer[list->used + 1] = 0;
        }
        list->full = 1;
        return;
    }
    memcpy(list->buffer + list->used, name, len + 1);
    list->used += (uint32_t)len + 1;
    list->buffer[list->used] = 0;
}

static uint32_t end_list(name_list *list)
{
    if (list->buffer != NULL && list->size >= 2 && !list->full) list->buffer[list->used] = 0;
    else if (list->buffer != NULL && list->size == 1) list->buffer[0] = 0;
    return list->used;
}

uint32_t GetPrivateProfileStringA(const char *section, const char *key, const char *def, char *buffer, uint32_t size, const char *file)
{
    char *text = read_ini(file);
    entry *entries = NULL;
    size_t count = text != NULL ? parse(text, &entries) : 0;
    uint32_t result;
    if (section == NULL || key == NULL) {
        name_list list = {buffer, size, 0, 0};
        for (size_t i = 0; i < count; i++) {
            if (section == NULL && entries[i].key == NULL) add_name(&list, entries[i].section);
            else if (section != NULL && entries[i].key != NULL && strcasecmp(entries[i].section, section) == 0) add_name(&list, entries[i].key);
        }
        result = end_list(&list);
    } else {
        const char *found = NULL;
        for (size_t i = 0; i < count && found == NULL; i++)
            if (entries[i].key != NULL && strcasecmp(entries[i].section, section) == 0 && strcasecmp(entries[i].key, key) == 0)
                found = entries[i].value;
        if (found != NULL) {
            result = copy_value(found, buffer, size);
        } else {
            /* the default, less its trailing blanks */
            char *copy = strdup(def != NULL ? def : "");
            char *end = copy != NULL ? copy + strlen(copy) : NULL;
            while (end != NULL && end > copy && end[-1] == ' ') *--end = 0;
            result = copy_value(copy != NULL ? copy : "", buffer, size);
            free(copy);
        }
    }
    free(entries);
    free(text);
    return result;
}

uint32_t GetPrivateProfileSectionNamesA(char *buffer, uint32_t size, const char *file)
{
    return GetPrivateProfileStringA(NULL, NULL, "", buffer, size, file);
}

/* ---- the user's locale ---- */

static const struct { const char *name; uint32_t lcid; } locales[] = {
    {"fr_FR", 0x040C}, {"fr_BE", 0x080C}, {"fr_CA", 0x0C0C}, {"fr_CH", 0x100C}, {"fr_LU", 0x140C},
    {"en_US", 0x0409}, {"en_GB", 0x0809}, {"en_AU", 0x0C09}, {"en_CA", 0x1009},
    {"de_DE", 0x0407}, {"de_CH", 0x0807}, {"de_AT", 0x0C07}, {"es_ES", 0x0C0A}, {"it_IT", 0x0410},
    {"nl_NL", 0x0413}, {"nl_BE", 0x0813}, {"pt_BR", 0x0416}, {"pt_PT", 0x0816},
    {"fr", 0x040C}, {"en", 0x0409}, {"de", 0x0407}, {"es", 0x0C0A}, {"it", 0x0410}, {"nl", 0x0413}, {"pt", 0x0816}};

uint32_t GetUserDefaultLCID(void)
{
    const char *names[] = {"LC_ALL", "LC_NUMERIC", "LANG"};
    for (size_t n = 0; n < 3; n++) {
        const char *value = getenv(names[n]);
        if (value == NULL || *value == 0) continue;
        for (size_t i = 0; i < sizeof locales / sizeof locales[0]; i++) {
            size_t len = strlen(locales[i].name);
            if (strncmp(value, locales[i].name, len) == 0 && (value[len] == 0 || value[len] == '.' || value[len] == '@' || value[len] == '_'))
                return locales[i].lcid;
        }
        break;
    }
    return 0x0409;
}
