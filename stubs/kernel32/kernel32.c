/*
 * Stand-in for Windows' kernel32.dll under Mono: only GetPrivateProfileStringA, the one profile
 * call that IniFile runs (hw2000.ini). Built by PNTools.vbproj into libkernel32.so beside
 * PNTools.exe. Sections and keys match without regard to case, as on Windows; the value is
 * trimmed, and surrounding double quotes are dropped.
 */
#include <ctype.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s)
{
    char *e;
    while (*s && isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = '\0';
    return s;
}

static unsigned int copy_out(const char *value, char *ret, unsigned int size)
{
    size_t n = strlen(value);
    if (size == 0) return 0;
    if (n > size - 1) n = size - 1;
    memcpy(ret, value, n);
    ret[n] = '\0';
    return (unsigned int)n;
}

unsigned int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                                      char *ret, unsigned int size, const char *file)
{
    char line[4096];
    int in_section = 0;
    FILE *f;

    if (def == NULL) def = "";
    if (section == NULL || key == NULL || file == NULL) return copy_out(def, ret, size);
    f = fopen(file, "r");
    if (f == NULL) return copy_out(def, ret, size);

    while (fgets(line, sizeof line, f) != NULL) {
        char *s = trim(line), *eq;
        if (*s == ';' || *s == '\0') continue;
        if (*s == '[') {
            char *end = strchr(s, ']');
            if (end != NULL) *end = '\0';
            in_section = strcasecmp(trim(s + 1), section) == 0;
            continue;
        }
        if (!in_section || (eq = strchr(s, '=')) == NULL) continue;
        *eq = '\0';
        if (strcasecmp(trim(s), key) == 0) {
            char *v = trim(eq + 1);
            size_t n = strlen(v);
            if (n >= 2 && v[0] == '"' && v[n - 1] == '"') {
                v[n - 1] = '\0';
                v++;
            }
            fclose(f);
            return copy_out(v, ret, size);
        }
    }
    fclose(f);
    return copy_out(def, ret, size);
}
