/* Shared by the NetLib stand-ins: the program hands over Windows paths; this turns one into this machine's. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

static char *local_path(const char *windows_path)
{
    char *path = strdup(windows_path), *c;
    for (c = path; *c; c++)
        if (*c == '\\')
            *c = '/';
    return path;
}
