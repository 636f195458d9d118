/* Stand-in for NetLib's secbuild.dll (libsecbuild.so), built with gcc into the program's folder on Linux:
 * build3 writes the protection profile that makes exe run with its data files encrypted. */
#include <unistd.h>
#include "netlib.h"

#define B3E_BADEXE 2
#define B3E_BADCREATE 5

int build3(const char *exe, const char *param, int flags, const char *key, const char *profile,
           const char *proxy, const char *rules, int reserved)
{
    char *exe_path = local_path(exe), *profile_path = local_path(profile);
    FILE *file = NULL;
    int result = 0;

    if (access(exe_path, F_OK) != 0)
        result = B3E_BADEXE;
    else if ((file = fopen(profile_path, "w")) == NULL)
        result = B3E_BADCREATE;
    else {
        /* The key stays out of the profile; the rules' leading 1 marks the rules' format. */
        fprintf(file, "exe=%s\nparam=%s\nflags=%#x\nproxy=%s\nrules=%s\n", exe, param, flags, proxy,
                rules + (rules[0] == 1));
        fclose(file);
    }
    free(exe_path);
    free(profile_path);
    return result;
}
