/* Stand-in for the kernel32 entry points that ZalteVex calls: reading an INI file as
   GetPrivateProfileString does, and the temp folder as GetTempPathA gives it.
   Built by stubs/Interop/Interop.vbproj into libkernel32.so, where Mono looks for "kernel32". */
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
    while (end > s && isspace((unsigned char)end[-1])) *--end = '\0';
    return s;
}

static int copy_out(const char *value, char *buf, int size)
{
    int n = (int)strlen(value);
    if (n > size - 1) n = size - 1;
    memcpy(buf, value, n);
    buf[n] = '\0';
    return n;
}

/* Section and key match without regard to case; a missing file, section or key gives the
   default. Returns the count of characters copied, cut to the buffer. */
int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *buf, int size, const char *file)
{
    char path[4096], line[4096], *p, *eq, *found = NULL;
    int in_section = 0, n;
    FILE *f;

    if (buf == NULL || size <= 0) return 0;
    snprintf(path, sizeof path, "%s", file ? file : "");
    for (p = path; *p; p++)
        if (*p == '\\') *p = '/';
    f = fopen(path, "r");
    while (f && section && key && !found && fgets(line, sizeof line, f)) {
        p = line;
        if ((unsigned char)p[0] == 0xEF && (unsigned char)p[1] == 0xBB && (unsigned char)p[2] == 0xBF) p += 3;
        p = trim(p);
        if (*p == '[') {
            char *close = strchr(p, ']');
            if (close) *close = '\0';
            in_section = strcasecmp(trim(p + 1), section) == 0;
        } else if (in_section && *p != ';' && (eq = strchr(p, '=')) != NULL) {
            *eq = '\0';
            if (strcasecmp(trim(p), key) == 0) {
                found = trim(eq + 1);
                n = (int)strlen(found);
                if (n >= 2 && (found[0] == '"' || found[0] == '\'') && found[n - 1] == found[0]) {
                    found[n - 1] = '\0';
                    found++;
                }
            }
        }
    }
    if (f) fclose(f);
    if (found) return copy_out(found, buf, size);
    snprintf(line, sizeof line, "%s", def ? def : "");
    return copy_out(trim(line), buf, size);
}

/* The name that Declare Auto binds to under Mono. */
int GetPrivateProfileString(const char *section, const char *key, const char *def,
                            char *buf, int size, const char *file)
{
    return GetPrivateProfileStringA(section, key, def, buf, size, file);
}

/* The temp folder with a trailing separator; the size needed when the buffer is too small. */
int GetTempPathA(int size, char *buf)
{
    const char *tmp = getenv("TMPDIR");
    char path[4096];
    int n;

    if (tmp == NULL || *tmp == '\0') tmp = "/tmp";
    n = snprintf(path, sizeof path, "%s%s", tmp, tmp[strlen(tmp) - 1] == '/' ? "" : "/");
    if (n + 1 > size) return n + 1;
    memcpy(buf, path, n + 1);
    return n;
}
