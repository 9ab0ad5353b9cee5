/* Stand-in for winmm.dll under Mono on Linux (libwinmm.so): mciSendStringW only prints the MCI
 * command on stderr; no sound is played. */
#include "winapi.h"

#include <stdio.h>
#include <stdlib.h>

/* Mono looks up the CharSet.Unicode import "mciSendString" as mciSendString, then mciSendStringW. */
EXPORT unsigned mciSendStringW(const char16_t *command, char16_t *result, unsigned length, void *callback)
{
    (void)callback;
    char *text = u16_to_utf8(command);
    fprintf(stderr, "[winmm] mciSendString \"%s\"\n", text ? text : "");
    free(text);
    if (result && length) result[0] = 0;
    return 0;
}
