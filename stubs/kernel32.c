/* Stand-in for the two Windows Kernel32 profile calls that HelperClass declares,
 * GetPrivateProfileString and WritePrivateProfileString, which read and write INI files.
 * Built as stubs/libKernel32.so; Mono binds the Declare to it when LD_LIBRARY_PATH holds
 * stubs/. Mono passes the strings as UTF-8. Section and key names match ignoring case, and
 * spaces around names and values do not count. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

typedef struct { char **lines; size_t count; const char *eol; } ini_t;

/* Reads the file as lines without their ends, and which end its first line has; a missing file
 * gives no lines. */
static void ini_read(const char *file, ini_t *ini)
{
    char *buf = NULL;
    size_t cap = 0;
    FILE *f = fopen(file, "r");
    ini->lines = NULL;
    ini->count = 0;
    ini->eol = "\r\n";
    if (!f)
        return;
    while (getline(&buf, &cap, f) >= 0) {
        if (ini->count == 0 && !strstr(buf, "\r\n"))
            ini->eol = "\n";
        buf[strcspn(buf, "\r\n")] = '\0';
        ini->lines = realloc(ini->lines, (ini->count + 1) * sizeof(char *));
        ini->lines[ini->count++] = strdup(buf);
    }
    free(buf);
    fclose(f);
}

static void ini_free(ini_t *ini)
{
    for (size_t i = 0; i < ini->count; i++)
        free(ini->lines[i]);
    free(ini->lines);
}

/* Compares the text from s to e, without spaces around it, with name, ignoring case. */
static int same_name(const char *s, const char *e, const char *name)
{
    while (s < e && isspace((unsigned char)*s)) s++;
    while (e > s && isspace((unsigned char)e[-1])) e--;
    while (isspace((unsigned char)*name)) name++;
    size_t n = strlen(name);
    while (n > 0 && isspace((unsigned char)name[n - 1])) n--;
    return (size_t)(e - s) == n && strncasecmp(s, name, n) == 0;
}

/* The section header's line, or -1. */
static long find_section(const ini_t *ini, const char *section)
{
    for (size_t i = 0; i < ini->count; i++) {
        const char *l = ini->lines[i] + strspn(ini->lines[i], " \t");
        const char *end = strchr(l, ']');
        if (*l == '[' && end && same_name(l + 1, end, section))
            return (long)i;
    }
    return -1;
}

/* The line after the section's last line. */
static size_t section_end(const ini_t *ini, long sec)
{
    size_t i = (size_t)sec + 1;
    while (i < ini->count && ini->lines[i][strspn(ini->lines[i], " \t")] != '[')
        i++;
    return i;
}

/* The key's line in the section, or -1. */
static long find_key(const ini_t *ini, long sec, const char *key)
{
    size_t end = section_end(ini, sec);
    for (size_t i = (size_t)sec + 1; i < end; i++) {
        const char *eq = strchr(ini->lines[i], '=');
        if (eq && same_name(ini->lines[i], eq, key))
            return (long)i;
    }
    return -1;
}

int GetPrivateProfileString(const char *section, const char *key, const char *def,
                            char *buffer, int size, const char *file)
{
    ini_t ini;
    const char *value = def ? def : "";
    ini_read(file, &ini);
    long sec = find_section(&ini, section);
    long line = sec < 0 ? -1 : find_key(&ini, sec, key);
    if (line >= 0)
        value = strchr(ini.lines[line], '=') + 1;
    while (isspace((unsigned char)*value)) value++;
    size_t n = strlen(value);
    while (n > 0 && isspace((unsigned char)value[n - 1])) n--;
    if (n > (size_t)size - 1)
        n = (size_t)size - 1;
    while (n > 0 && ((unsigned char)value[n] & 0xC0) == 0x80)
        n--; /* does not cut a UTF-8 character in two */
    memcpy(buffer, value, n);
    buffer[n] = '\0';
    ini_free(&ini);
    /* The caller counts UTF-16 chars: one per UTF-8 lead byte, two for a 4-byte one. */
    int chars = 0;
    for (size_t i = 0; i < n; i++) {
        unsigned char c = (unsigned char)buffer[i];
        chars += (c & 0xC0) != 0x80;
        chars += c >= 0xF0;
    }
    return chars;
}

int WritePrivateProfileString(const char *section, const char *key, const char *value,
                              const char *file)
{
    ini_t ini;
    char *entry = NULL;
    ini_read(file, &ini);
    if (value) {
        entry = malloc(strlen(key) + strlen(value) + 2);
        sprintf(entry, "%s=%s", key, value);
    }
    long sec = find_section(&ini, section);
    long line = sec < 0 ? -1 : find_key(&ini, sec, key);
    if (line >= 0) {
        free(ini.lines[line]);
        if (entry) {
            ini.lines[line] = entry;
        } else {
            memmove(&ini.lines[line], &ini.lines[line + 1],
                    (ini.count - (size_t)line - 1) * sizeof(char *));
            ini.count--;
        }
    } else if (entry) {
        size_t at;
        ini.lines = realloc(ini.lines, (ini.count + 2) * sizeof(char *));
        if (sec < 0) {
            at = ini.count;
            ini.lines[ini.count++] = malloc(strlen(section) + 3);
            sprintf(ini.lines[at++], "[%s]", section);
        } else {
            /* after the section's last line that is not blank */
            at = section_end(&ini, sec);
            while (at > (size_t)sec + 1 && ini.lines[at - 1][strspn(ini.lines[at - 1], " \t")] == '\0')
                at--;
        }
        memmove(&ini.lines[at + 1], &ini.lines[at], (ini.count - at) * sizeof(char *));
        ini.lines[at] = entry;
        ini.count++;
    }
    int ok = 1;
    if (line >= 0 || entry) {
        FILE *f = fopen(file, "w");
        ok = f != NULL;
        for (size_t i = 0; f && i < ini.count; i++)
            fprintf(f, "%s%s", ini.lines[i], ini.eol);
        if (f)
            fclose(f);
    }
    ini_free(&ini);
    return ok;
}
