/*
 * Stand-in for the one kernel32 export the program calls, GetCurrentPackageFullName, which Mono
 * on Linux does not have. It answers as Windows does: APPMODEL_ERROR_NO_PACKAGE for a process
 * outside an app package, unless the environment variable PACKAGE_FULL_NAME names the package
 * the process runs in; then it answers as for a packaged process.
 */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

#define ERROR_SUCCESS 0
#define ERROR_INSUFFICIENT_BUFFER 122
#define APPMODEL_ERROR_NO_PACKAGE 15700

int32_t GetCurrentPackageFullName(uint32_t *length, uint16_t *name)
{
    const char *package = getenv("PACKAGE_FULL_NAME");
    uint32_t needed, i;

    if (package == NULL || *package == '\0')
        return APPMODEL_ERROR_NO_PACKAGE;
    needed = (uint32_t)strlen(package) + 1;
    if (*length < needed || name == NULL) {
        *length = needed;
        return ERROR_INSUFFICIENT_BUFFER;
    }
    for (i = 0; i < needed; i++)
        name[i] = (uint16_t)(unsigned char)package[i];
    *length = needed;
    return ERROR_SUCCESS;
}
