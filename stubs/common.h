/* Helpers shared by the C stand-ins for the Windows DLLs in this folder. */
#include <ctype.h>
#include <string.h>
#include <strings.h>

/* Windows paths use backslashes; read them as slashes, as MONO_IOMAP does for the managed side. */
static inline void unix_path(char *dst, const char *src, size_t size)
{
    size_t i;
    for (i = 0; src[i] && i + 1 < size; i++)
        dst[i] = src[i] == '\\' ? '/' : src[i];
    dst[i] = '\0';
}

/* Trims white space (the line end included) at both ends, in place. */
static inline char *trim(char *s)
{
    char *end;
    while (isspace((unsigned char)*s))
        s++;
    end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1]))
        *--end = '\0';
    return s;
}

/* The trimmed value of a name=value line whose name, ignoring case, is name; else NULL. Cuts the
   line at its '='. */
static inline char *value_of(char *line, const char *name)
{
    char *value = strchr(line, '=');
    if (!value)
        return NULL;
    *value++ = '\0';
    return strcasecmp(trim(line), name) == 0 ? trim(value) : NULL;
}

/* Copies at most size-1 characters of src and the terminating NUL; returns the characters copied. */
static inline size_t copy_out(char *dst, const char *src, size_t size)
{
    size_t n = strlen(src);
    if (size == 0)
        return 0;
    if (n > size - 1)
        n = size - 1;
    memcpy(dst, src, n);
    dst[n] = '\0';
    return n;
}
