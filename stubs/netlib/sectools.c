/* Stand-in for NetLib's sectools.dll (libsectools.so), built with gcc into the program's folder on Linux:
 * N_SETKEY keeps a key under a key number; N_ENCODEFILE and N_DECODEFILE encrypt and decrypt a file with it,
 * "<" as the target meaning in place. The cipher is this stand-in's own: the file XORed with a stream drawn
 * from the key, so decoding is the same pass; the key itself is never written out. */
#include "netlib.h"

#define MAX_KEYS 8

static char *keys[MAX_KEYS];

/* Mono maps the Windows export "_N_SETKEY@8" onto this name (the program's App.config). */
int N_SETKEY(const char *key, int attributes)
{
    int number;

    if (key == NULL || *key == '\0')
        return 0;
    for (number = 1; number <= MAX_KEYS; number++)
        if (keys[number - 1] == NULL) {
            keys[number - 1] = strdup(key);
            return number;
        }
    return 0;
}

static int code_file(const char *source, const char *target, int number)
{
    char *source_path, *target_path;
    unsigned char *data;
    unsigned int state = 2166136261u;
    const char *c;
    long size, i;
    FILE *file;
    int result = 1;

    if (number < 1 || number > MAX_KEYS || keys[number - 1] == NULL)
        return 1;
    source_path = local_path(source);
    target_path = local_path(strcmp(target, "<") ? target : source);
    if ((file = fopen(source_path, "rb")) != NULL) {
        fseek(file, 0, SEEK_END);
        size = ftell(file);
        rewind(file);
        data = malloc(size + 1);
        result = fread(data, 1, size, file) != (size_t)size;
        fclose(file);
        for (c = keys[number - 1]; *c; c++) /* FNV-1a of the key seeds an xorshift stream */
            state = (state ^ (unsigned char)*c) * 16777619u;
        for (i = 0; i < size; i++) {
            state ^= state << 13;
            state ^= state >> 17;
            state ^= state << 5;
            data[i] ^= (unsigned char)state;
        }
        if (result == 0 && (file = fopen(target_path, "wb")) != NULL) {
            result = fwrite(data, 1, size, file) != (size_t)size;
            fclose(file);
        } else
            result = 1;
        free(data);
    }
    free(source_path);
    free(target_path);
    return result;
}

int N_ENCODEFILE(const char *source, const char *target, int number)
{
    return code_file(source, target, number);
}

int N_DECODEFILE(const char *source, const char *target, int number)
{
    return code_file(source, target, number);
}
