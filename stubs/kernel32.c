/* Stand-in for kernel32.dll: GetPrivateProfileStringA, the ini reader that frmMain_Load calls.
   Built as libkernel32.so beside HaspUpd.exe, where Mono looks for Lib "kernel32". */
#include <stdio.h>
#include "common.h"

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *ret, int size, const char *file)
{
    char path[4096], line[4096], *name, *value;
    int in_section = 0;
    FILE *f;

    unix_path(path, file, sizeof path);
    f = fopen(path, "r");
    if (f) {
        while (fgets(line, sizeof line, f)) {
            name = trim(line);
            if (*name == '[') {
                value = strchr(name, ']');
                if (value)
                    *value = '\0';
                in_section = strcasecmp(trim(name + 1), section) == 0;
            } else if (in_section && (value = value_of(name, key)) != NULL) {
                fclose(f);
                return (int)copy_out(ret, value, size > 0 ? (size_t)size : 0);
            }
        }
        fclose(f);
    }
    return (int)copy_out(ret, def ? def : "", size > 0 ? (size_t)size : 0);
}
