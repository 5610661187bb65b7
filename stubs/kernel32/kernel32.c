/* Stand-in for Windows' kernel32.dll on Linux: GetPrivateProfileString only, as the program
 * declares it. Mono loads it as libkernel32.so beside the exe and passes strings as UTF-8.
 * The INI file is parsed by libinih; the path's backslashes are turned into slashes. */
#include <ini.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

struct lookup { const char *section, *key; char *value; };

static int on_entry(void *user, const char *section, const char *key, const char *value)
{
    struct lookup *l = user;
    if (!l->value && strcasecmp(section, l->section) == 0 && strcasecmp(key, l->key) == 0)
        l->value = strdup(value);
    return 1;
}

int GetPrivateProfileString(const char *section, const char *key, const char *def,
                            char *returned, int size, const char *fileName)
{
    struct lookup l = { section, key, NULL };
    char *path = strdup(fileName);
    for (char *p = path; *p; p++)
        if (*p == '\\') *p = '/';
    ini_parse(path, on_entry, &l);
    free(path);
    const char *value = l.value ? l.value : (def ? def : "");
    int n = size > 0 ? (int)strlen(value) : 0;
    if (n > size - 1) n = size - 1;
    if (size > 0) {
        memcpy(returned, value, n);
        returned[n] = '\0';
    }
    free(l.value);
    return n;
}
