/* Stand-in for kernel32's GetPrivateProfileStringA (a Windows DLL): reads an INI file as Windows
 * does for the project's calls. Section and key match without regard to case, values are trimmed
 * and lose one pair of surrounding quotes, the default is copied when the key is absent, and the
 * number of characters copied is returned. A backslash in the file's path is a folder separator. */
#include <ctype.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s)
{
    char *end;
    while (isspace((unsigned char)*s)) s++;
    end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1])) *--end = '\0';
    return s;
}

static int copy_out(const char *value, char *buffer, int size)
{
    int n;
    if (buffer == NULL || size <= 0) return 0;
    n = (int)strlen(value);
    if (n > size - 1) n = size - 1;
    memcpy(buffer, value, n);
    buffer[n] = '\0';
    return n;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *buffer, int size, const char *file)
{
    char path[4096], line[4096], fallback[4096];
    char *p, *s, *eq, *value;
    int in_section = 0;
    size_t len;
    FILE *f;

    snprintf(fallback, sizeof fallback, "%s", def ? def : "");
    if (file == NULL || section == NULL || key == NULL) return copy_out(trim(fallback), buffer, size);
    snprintf(path, sizeof path, "%s", file);
    for (p = path; *p; p++) if (*p == '\\') *p = '/';
    f = fopen(path, "r");
    if (f == NULL) return copy_out(trim(fallback), buffer, size);
    while (fgets(line, sizeof line, f) != NULL) {
        s = trim(line);
        if (*s == ';' || *s == '\0') continue;
        if (*s == '[') {
            p = strchr(s, ']');
            if (p != NULL) *p = '\0';
            in_section = strcasecmp(trim(s + 1), section) == 0;
            continue;
        }
        if (!in_section || (eq = strchr(s, '=')) == NULL) continue;
        *eq = '\0';
        if (strcasecmp(trim(s), key) != 0) continue;
        value = trim(eq + 1);
        len = strlen(value);
        if (len >= 2 && (value[0] == '"' || value[0] == '\'') && value[len - 1] == value[0]) {
            value[len - 1] = '\0';
            value++;
        }
        fclose(f);
        return copy_out(value, buffer, size);
    }
    fclose(f);
    return copy_out(trim(fallback), buffer, size);
}
