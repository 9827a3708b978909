/* Stand-in for Windows' kernel32.dll: GetPrivateProfileString alone, as SynPrice declares it.
   Built into libkernel32.so beside SynPrice.exe: gcc -shared -fPIC -o libkernel32.so kernel32.c */
#include <ctype.h>
#include <dirent.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s)
{
    char *end = s + strlen(s);
    while (isspace((unsigned char)*s)) s++;
    while (end > s && isspace((unsigned char)end[-1])) *--end = 0;
    return s;
}

/* A Windows path: '\' counts as '/', and the file name matches case-insensitively within its folder. */
static FILE *open_ini(const char *name)
{
    char path[4096], full[4400], *slash, *p;
    const char *folder = ".", *file = path;
    struct dirent *entry;
    FILE *f = NULL;
    DIR *dir;
    snprintf(path, sizeof path, "%s", name);
    for (p = path; *p; p++) if (*p == '\\') *p = '/';
    if ((slash = strrchr(path, '/')) != NULL) {
        *slash = 0;
        folder = slash == path ? "/" : path;
        file = slash + 1;
    }
    if ((dir = opendir(folder)) == NULL) return NULL;
    while (!f && (entry = readdir(dir)) != NULL)
        if (strcasecmp(entry->d_name, file) == 0) {
            snprintf(full, sizeof full, "%s/%s", folder, entry->d_name);
            f = fopen(full, "r");
        }
    closedir(dir);
    return f;
}

/* Copies the value of key in section app (both matched case-insensitively, the value trimmed), or the
   default when the key or the file is missing: at most size-1 characters, NUL-terminated. Returns the
   count copied. */
int GetPrivateProfileString(const char *app, const char *key, const char *def, char *out, int size, const char *name)
{
    char line[4096], *s, *eq, *end;
    const char *value = NULL;
    int in_section = 0, n;
    FILE *f = open_ini(name);
    while (f && !value && fgets(line, sizeof line, f)) {
        s = trim(line);
        if (*s == '[') {
            if ((end = strchr(s, ']')) != NULL) *end = 0;
            in_section = strcasecmp(trim(s + 1), app) == 0;
        } else if (in_section && (eq = strchr(s, '=')) != NULL) {
            *eq = 0;
            if (strcasecmp(trim(s), key) == 0) value = trim(eq + 1);
        }
    }
    if (f) fclose(f);
    if (!value) value = def ? def : "";
    n = (int)strlen(value);
    if (n > size - 1) n = size - 1;
    memcpy(out, value, n);
    out[n] = 0;
    return n;
}
