/* Stand-in for the one Windows kernel32 call the command makes, GetPrivateProfileStringA,
   built as libkernel32.so beside the assemblies so that Mono finds the unchanged Declare.
   It reads an INI file: [section] lines, key=value lines, names matched case-insensitively. */
#include <stdio.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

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
    int n = (int)strlen(value);
    if (size <= 0) return 0;
    if (n > size - 1) n = size - 1;
    memcpy(buffer, value, n);
    buffer[n] = '\0';
    return n;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *buffer, int size, const char *file)
{
    char path[4096], line[4096], *p, *eq;
    int in_section = 0;
    FILE *f;

    /* The caller builds the path with a Windows backslash. */
    snprintf(path, sizeof path, "%s", file ? file : "");
    for (p = path; *p; p++) if (*p == '\\') *p = '/';

    f = fopen(path, "r");
    if (f && section && key) {
        while (fgets(line, sizeof line, f)) {
            p = trim(line);
            if (*p == '[') {
                eq = strchr(p, ']');
                if (eq) *eq = '\0';
                in_section = strcasecmp(trim(p + 1), section) == 0;
            } else if (in_section && *p != ';' && (eq = strchr(p, '='))) {
                *eq = '\0';
                if (strcasecmp(trim(p), key) == 0) {
                    fclose(f);
                    return copy_out(trim(eq + 1), buffer, size);
                }
            }
        }
    }
    if (f) fclose(f);
    return copy_out(def ? def : "", buffer, size);
}
