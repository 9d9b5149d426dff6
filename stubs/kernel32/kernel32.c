/* Stand-in for kernel32's GetPrivateProfileStringA (a Windows DLL), built as libkernel32.so
 * beside the library so that Mono answers ModuleProc's Declare ... Lib "kernel32" with it.
 * Only the call that GetIniStr makes: one key of one section of an INI file. */
#include <ctype.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = '\0';
    return s;
}

static int copy_out(const char *value, char *buf, int size)
{
    int len = (int)strlen(value);
    if (size <= 0) return 0;
    if (len > size - 1) len = size - 1;
    memcpy(buf, value, len);
    buf[len] = '\0';
    return len;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *buf, int size, const char *fileName)
{
    char path[4096], line[4096], *p, *eq;
    int inSection = 0;
    FILE *f;
    size_t i;

    if (def == NULL) def = "";
    /* The path arrives written with "\" as the code builds it. */
    snprintf(path, sizeof(path), "%s", fileName ? fileName : "");
    for (i = 0; path[i]; i++) if (path[i] == '\\') path[i] = '/';
    f = fopen(path, "r");
    if (f == NULL || section == NULL || key == NULL) {
        if (f) fclose(f);
        return copy_out(def, buf, size);
    }
    while (fgets(line, sizeof(line), f)) {
        p = trim(line);
        if (*p == '[') {
            char *end = strchr(p, ']');
            if (end) *end = '\0';
            inSection = strcasecmp(trim(p + 1), section) == 0;
        } else if (inSection && *p != ';' && (eq = strchr(p, '=')) != NULL) {
            *eq = '\0';
            if (strcasecmp(trim(p), key) == 0) {
                fclose(f);
                return copy_out(trim(eq + 1), buf, size);
            }
        }
    }
    fclose(f);
    return copy_out(def, buf, size);
}
