/*
 * Stand-in for kernel32's GetPrivateProfileStringA (Windows only), mapped by the programs'
 * <dllmap>. Reads key=value of [section] from an ini file whose path may use backslashes.
 */
#include <stdio.h>
#include <string.h>
#include <ctype.h>

static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = '\0';
    return s;
}

int GetPrivateProfileStringA(const char *app, const char *key, const char *def,
                             char *ret, int size, const char *file)
{
    char path[4096], line[4096];
    const char *value = def ? def : "";
    int in_section = 0, n;
    FILE *fp;

    snprintf(path, sizeof path, "%s", file);
    for (char *p = path; *p; p++) if (*p == '\\') *p = '/';
    fp = fopen(path, "r");
    if (fp) {
        while (fgets(line, sizeof line, fp)) {
            char *s = trim(line), *eq;
            if (*s == '[') {
                char *end = strchr(s, ']');
                if (end) *end = '\0';
                in_section = strcasecmp(s + 1, app) == 0;
            } else if (in_section && (eq = strchr(s, '=')) != NULL) {
                *eq = '\0';
                if (strcasecmp(trim(s), key) == 0) {
                    value = trim(eq + 1);
                    break;
                }
            }
        }
    }
    if (size <= 0) { if (fp) fclose(fp); return 0; }
    snprintf(ret, size, "%s", value);
    n = (int)strlen(ret);
    if (fp) fclose(fp);
    return n;
}
