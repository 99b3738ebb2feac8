/* Stand-in for the Windows DLL kernel32, which can't be had here: the two ini-file readers that
   DSApi declares, GetPrivateProfileString and GetPrivateProfileInt. Mono loads it as
   libkernel32.so from the folder of CrmPlugin.dll. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s)
{
    char *end;
    while (isspace((unsigned char)*s)) s++;
    end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1])) end--;
    *end = '\0';
    return s;
}

/* Copies the value of key in section into value (size bytes); returns 1 when the key is found. */
static int find_value(const char *section, const char *key, const char *file, char *value, size_t size)
{
    char line[4096];
    int in_section = 0, found = 0;
    FILE *f = fopen(file, "r");
    if (f == NULL) return 0;
    while (!found && fgets(line, sizeof line, f) != NULL) {
        char *s = trim(line), *eq;
        if (*s == '[') {
            char *close = strchr(s, ']');
            if (close != NULL) *close = '\0';
            in_section = strcasecmp(trim(s + 1), section) == 0;
        } else if (in_section && (eq = strchr(s, '=')) != NULL) {
            *eq = '\0';
            if (strcasecmp(trim(s), key) == 0) {
                snprintf(value, size, "%s", trim(eq + 1));
                found = 1;
            }
        }
    }
    fclose(f);
    return found;
}

int GetPrivateProfileString(const char *lpSectionName, const char *lpKeyName, const char *lpDefault,
                            char *lpReturnedString, int nSize, const char *lpFileName)
{
    char value[4096];
    size_t len;
    if (nSize <= 0) return 0;
    if (!find_value(lpSectionName, lpKeyName, lpFileName, value, sizeof value))
        snprintf(value, sizeof value, "%s", lpDefault != NULL ? lpDefault : "");
    len = strlen(value);
    if (len > (size_t)nSize - 1) len = (size_t)nSize - 1;
    memcpy(lpReturnedString, value, len);
    lpReturnedString[len] = '\0';
    return (int)len;
}

int GetPrivateProfileInt(const char *lpSectionName, const char *lpKeyName, int iDefault, const char *lpFileName)
{
    char value[4096];
    if (!find_value(lpSectionName, lpKeyName, lpFileName, value, sizeof value)) return iDefault;
    return (int)strtol(value, NULL, 10);
}
