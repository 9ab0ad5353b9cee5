/* Stand-in text helpers: Windows-1252 and UTF-8 conversion of single characters. Shared by the
 * Windows API stand-in (libkernel32, libuser32, libwinmm) and the GTA:SA:MP stand-in. */
#ifndef CHARSET_H
#define CHARSET_H

#include <stdint.h>

/* Code point of a Windows-1252 byte. */
uint32_t from_1252(unsigned char b);

/* Windows-1252 byte of a code point; '?' when it has none. */
unsigned char to_1252(uint32_t c);

/* Writes c as UTF-8 at p; gives the end. */
char *put_utf8(char *p, uint32_t c);

#endif
