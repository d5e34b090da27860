/* Stand-in for the one kernel32 call the programs make, GetPrivateProfileStringW, which Mono
 * does not have. Mono hands the Declare strings over as 8-bit text and copies the buffer back.
 * A Windows-style file name has its backslashes read as slashes, as MONO_IOMAP does for managed code.
 * Built by the build into libkernel32.so beside the exe. */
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

int GetPrivateProfileStringW(const char *section, const char *key, const char *def,
                             char *buffer, int size, const char *file)
{
    char line[4096], name[4096], *value = NULL, *s, *eq;
    int in_section = 0, len;
    FILE *f;

    snprintf(name, sizeof name, "%s", file);
    for (s = name; *s; s++)
        if (*s == '\\') *s = '/';
    f = fopen(name, "r");

    while (f && !value && fgets(line, sizeof line, f)) {
        s = trim(line);
        if (*s == '[') {
            eq = strchr(s, ']');
            if (eq) *eq = '\0';
            in_section = strcasecmp(trim(s + 1), section) == 0;
        } else if (in_section && *s != ';' && (eq = strchr(s, '=')) != NULL) {
            *eq = '\0';
            if (strcasecmp(trim(s), key) == 0) value = trim(eq + 1);
        }
    }
    if (f) fclose(f);
    if (!value) value = (char *)(def ? def : "");
    if (size <= 0) return 0;
    len = (int)strlen(value);
    if (len > size - 1) len = size - 1;
    memcpy(buffer, value, len);
    buffer[len] = '\0';
    return len;
}
