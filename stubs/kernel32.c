/* Stand-in for Windows' Kernel32.dll, for Tools.ShortPathName under Mono: this file system
   has no short names, so the short name of an existing path is the path itself. */
#include <string.h>
#include <sys/stat.h>

int GetShortPathName(const char *longPath, char *shortPath, int bufferSize)
{
    struct stat info;
    int length = (int)strlen(longPath);

    if (stat(longPath, &info) != 0)
        return 0;
    if (length >= bufferSize)
        return length + 1;
    memcpy(shortPath, longPath, length + 1);
    return length;
}
