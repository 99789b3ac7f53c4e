/* Stand-in for Windows' kernel32.dll, which can't be had here: GetPrivateProfileString reads the
   INI file for real. Built with gcc as libkernel32.so into the exe's folder (kernel32.vbproj). */
#include <ctype.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s)
{
    char *end;

    while (isspace((unsigned char)*s))
        s++;
    end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1]))
        *--end = '\0';
    return s;
}

int GetPrivateProfileString(const char *app, const char *key, const char *def,
                            char *ret, int size, const char *file)
{
    char path[4096], line[1024], *p, *end;
    const char *value = def ? def : "";
    int inSection = 0;
    FILE *f;

    snprintf(path, sizeof path, "%s", file);
    for (p = path; *p; p++)
        if (*p == '\\')
            *p = '/';
    if ((f = fopen(path, "r")) != NULL) {
        while (fgets(line, sizeof line, f)) {
            p = trim(line);
            if (*p == '[') {
                if ((end = strchr(p, ']')) != NULL)
                    *end = '\0';
                inSection = strcasecmp(p + 1, app) == 0;
            } else if (inSection && (end = strchr(p, '=')) != NULL) {
                *end = '\0';
                if (strcasecmp(trim(p), key) == 0) {
                    value = trim(end + 1);
                    break;
                }
            }
        }
        fclose(f);
    }
    if (size <= 0)
        return 0;
    snprintf(ret, size, "%s", value);
    return (int)strlen(ret);
}
