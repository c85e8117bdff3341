/*
 * Stand-in for two functions of the Windows DLL kernel32, which cannot be had here:
 * GetPrivateProfileStringA and WritePrivateProfileStringA, as ConfigFile declares them.
 * Built as libkernel32.so and put next to each exe, where Mono finds it for the Declare.
 * INI files: [section] lines and key=value lines; names match without regard to case;
 * backslashes in the file name are taken as path separators.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

typedef struct { char **lines; int count; } IniFile;

static void unix_path(const char *name, char *out, size_t size)
{
    size_t i;
    for (i = 0; name[i] && i + 1 < size; i++)
        out[i] = name[i] == '\\' ? '/' : name[i];
    out[i] = '\0';
}

static char *trim(char *s)
{
    char *end;
    while (isspace((unsigned char)*s)) s++;
    end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1])) *--end = '\0';
    return s;
}

static void load(const char *name, IniFile *ini)
{
    char path[4096], line[4096];
    FILE *f;
    ini->lines = NULL; ini->count = 0;
    unix_path(name, path, sizeof path);
    if (!(f = fopen(path, "r"))) return;
    while (fgets(line, sizeof line, f)) {
        line[strcspn(line, "\r\n")] = '\0';
        ini->lines = realloc(ini->lines, sizeof(char *) * (ini->count + 1));
        ini->lines[ini->count++] = strdup(line);
    }
    fclose(f);
}

static int save(const char *name, IniFile *ini)
{
    char path[4096];
    FILE *f;
    int i;
    unix_path(name, path, sizeof path);
    if (!(f = fopen(path, "w"))) return 0;
    for (i = 0; i < ini->count; i++)
        if (ini->lines[i]) fprintf(f, "%s\r\n", ini->lines[i]);
    fclose(f);
    return 1;
}

static void release(IniFile *ini)
{
    int i;
    for (i = 0; i < ini->count; i++) free(ini->lines[i]);
    free(ini->lines);
}

/* Section name of a "[name]" line, written into out; 0 when the line is no section header. */
static int section_of(const char *line, char *out, size_t size)
{
    char copy[4096], *s, *end;
    strncpy(copy, line, sizeof copy - 1); copy[sizeof copy - 1] = '\0';
    s = trim(copy);
    if (*s != '[' || !(end = strchr(s, ']'))) return 0;
    *end = '\0';
    strncpy(out, trim(s + 1), size - 1); out[size - 1] = '\0';
    return 1;
}

/* Key of a "key=value" line, written into out, and a pointer to its value; NULL when there is none. */
static const char *key_of(const char *line, char *out, size_t size)
{
    char copy[4096], *eq;
    const char *value;
    strncpy(copy, line, sizeof copy - 1); copy[sizeof copy - 1] = '\0';
    if (!(eq = strchr(copy, '='))) return NULL;
    *eq = '\0';
    strncpy(out, trim(copy), size - 1); out[size - 1] = '\0';
    value = strchr(line, '=') + 1;
    while (isspace((unsigned char)*value)) value++;
    return value;
}

/* Index of the section's header line, or -1; *end gets the index after the section's last line. */
static int find_section(IniFile *ini, const char *section, int *end)
{
    char name[4096];
    int i, start = -1;
    for (i = 0; i < ini->count; i++) {
        if (!ini->lines[i] || !section_of(ini->lines[i], name, sizeof name)) continue;
        if (start >= 0) break;
        if (strcasecmp(name, section) == 0) start = i;
    }
    *end = i;
    return start;
}

static int find_key(IniFile *ini, int start, int end, const char *key)
{
    char name[4096];
    int i;
    for (i = start + 1; i < end; i++)
        if (ini->lines[i] && key_of(ini->lines[i], name, sizeof name) && strcasecmp(name, key) == 0)
            return i;
    return -1;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *returned, int size, const char *file)
{
    IniFile ini;
    char name[4096];
    const char *value = def ? def : "";
    int start, end, line, length;
    load(file, &ini);
    start = section && key ? find_section(&ini, section, &end) : -1;
    line = start >= 0 ? find_key(&ini, start, end, key) : -1;
    if (line >= 0) value = key_of(ini.lines[line], name, sizeof name);
    if (size <= 0) { release(&ini); return 0; }
    length = (int)strlen(value);
    if (length > size - 1) length = size - 1;
    memcpy(returned, value, length);
    returned[length] = '\0';
    release(&ini);
    return length;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value, const char *file)
{
    IniFile ini;
    char *entry;
    int start, end, line, i, ok;
    if (!section || !file) return 0;
    load(file, &ini);
    start = find_section(&ini, section, &end);
    if (!key) {
        for (i = start; start >= 0 && i < end; i++) { free(ini.lines[i]); ini.lines[i] = NULL; }
    } else if (!value) {
        line = start >= 0 ? find_key(&ini, start, end, key) : -1;
        if (line >= 0) { free(ini.lines[line]); ini.lines[line] = NULL; }
    } else {
        entry = malloc(strlen(key) + strlen(value) + 2);
        sprintf(entry, "%s=%s", key, value);
        if (start < 0) {
            ini.lines = realloc(ini.lines, sizeof(char *) * (ini.count + 2));
            ini.lines[ini.count] = malloc(strlen(section) + 3);
            sprintf(ini.lines[ini.count++], "[%s]", section);
            ini.lines[ini.count++] = entry;
        } else if ((line = find_key(&ini, start, end, key)) >= 0) {
            free(ini.lines[line]);
            ini.lines[line] = entry;
        } else {
            /* new key: after the section's last non-blank line */
            while (end - 1 > start && (!ini.lines[end - 1] || !*trim(ini.lines[end - 1]))) end--;
            ini.lines = realloc(ini.lines, sizeof(char *) * (ini.count + 1));
            memmove(&ini.lines[end + 1], &ini.lines[end], sizeof(char *) * (ini.count - end));
            ini.lines[end] = entry;
            ini.count++;
        }
    }
    ok = save(file, &ini);
    release(&ini);
    return ok;
}
