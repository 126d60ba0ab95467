/* Stand-in for Windows' setupapi.dll, built as libsetupapi.so beside QuaraNix.exe, where Mono
 * finds it for "setupapi.dll". It holds the one function that the program calls,
 * SetupCopyOEMInfA, and copies the INF into the folder that the environment variable
 * SETUPAPI_DRIVER_STORE names, as oemN.inf with N the next free number. A failure returns FALSE
 * with the Windows error code in errno, which Mono hands on as the last DLL error. */
#include <dirent.h>
#include <errno.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define SPCOPY_NOOVERWRITE 0x8
#define ERROR_FILE_NOT_FOUND 2
#define ERROR_PATH_NOT_FOUND 3
#define ERROR_ACCESS_DENIED 5
#define ERROR_WRITE_FAULT 29
#define ERROR_FILE_EXISTS 80

static int fail(int code)
{
    errno = code;
    return 0;
}

static int error_of(int e)
{
    if (e == ENOENT || e == ENOTDIR) return ERROR_PATH_NOT_FOUND;
    if (e == EACCES || e == EPERM || e == EROFS) return ERROR_ACCESS_DENIED;
    return ERROR_WRITE_FAULT;
}

/* Reads a whole file; returns NULL when it cannot be read. */
static char *read_file(const char *path, long *size)
{
    FILE *f = fopen(path, "rb");
    char *data;

    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    *size = ftell(f);
    rewind(f);
    data = malloc(*size + 1);
    if (data && fread(data, 1, *size, f) != (size_t)*size) {
        free(data);
        data = NULL;
    }
    fclose(f);
    return data;
}

/* Is an oem*.inf in the store the same as the source? */
static int in_store(const char *store, const char *data, long size)
{
    DIR *dir = opendir(store);
    struct dirent *entry;
    char path[4096];
    int found = 0;

    if (!dir) return 0;
    while (!found && (entry = readdir(dir)) != NULL) {
        long other_size;
        char *other;

        if (strncmp(entry->d_name, "oem", 3) != 0 || !strstr(entry->d_name, ".inf")) continue;
        snprintf(path, sizeof path, "%s/%s", store, entry->d_name);
        other = read_file(path, &other_size);
        found = other && other_size == size && memcmp(other, data, size) == 0;
        free(other);
    }
    closedir(dir);
    return found;
}

int SetupCopyOEMInfA(const char *SourceInfFileName, const char *OEMSourceMediaLocation,
                     int OEMSourceMediaType, int CopyStyle, char *DestinationInfFileName,
                     int DestinationInfFileNameSize, void *RequiredSize,
                     void *DestinationInfFileNameComponent)
{
    const char *store = getenv("SETUPAPI_DRIVER_STORE");
    char source[4096], path[4096], *p, *data;
    long size;
    int n, written;
    FILE *f;

    if (!SourceInfFileName) return fail(ERROR_FILE_NOT_FOUND);
    if (!store || !*store) return fail(ERROR_PATH_NOT_FOUND);
    /* The program joins paths with "\". */
    snprintf(source, sizeof source, "%s", SourceInfFileName);
    for (p = source; *p; p++)
        if (*p == '\\') *p = '/';
    data = read_file(source, &size);
    if (!data) return fail(errno == ENOENT ? ERROR_FILE_NOT_FOUND : error_of(errno));
    if (in_store(store, data, size)) {
        free(data);
        return (CopyStyle & SPCOPY_NOOVERWRITE) ? fail(ERROR_FILE_EXISTS) : 1;
    }
    for (n = 0;; n++) {
        snprintf(path, sizeof path, "%s/oem%d.inf", store, n);
        f = fopen(path, "wbx");
        if (f || errno != EEXIST) break;
    }
    if (!f) {
        int code = error_of(errno);
        free(data);
        return fail(code);
    }
    written = fwrite(data, 1, size, f) == (size_t)size;
    free(data);
    if (fclose(f) != 0 || !written) {
        remove(path);
        return fail(ERROR_WRITE_FAULT);
    }
    return 1;
}
