/* Stand-in for the German keyboard layout of Windows (HKL 0x04070407): which virtual key types
 * which character. Shared by the Windows API stand-in (libuser32) and the GTA:SA:MP stand-in. */
#include "layout_de.h"

/* vk, unshifted, with Shift, with AltGr (0 = none). Letters A..Z are handled in code. */
static const struct { unsigned char vk; unsigned short plain, shift, altgr; } keys[] = {
    { 0x20, ' ', ' ', 0 },
    { '1', '1', '!', 0 },      { '2', '2', '"', 0x00B2 }, { '3', '3', 0x00A7, 0x00B3 },
    { '4', '4', '$', 0 },      { '5', '5', '%', 0 },      { '6', '6', '&', 0 },
    { '7', '7', '/', '{' },    { '8', '8', '(', '[' },    { '9', '9', ')', ']' },
    { '0', '0', '=', '}' },
    { 'Q', 'q', 'Q', '@' },    { 'E', 'e', 'E', 0x20AC }, { 'M', 'm', 'M', 0x00B5 },
    { 0xBA, 0x00FC, 0x00DC, 0 },                          /* ü Ü */
    { 0xBB, '+', '*', '~' },
    { 0xBC, ',', ';', 0 },
    { 0xBD, '-', '_', 0 },
    { 0xBE, '.', ':', 0 },
    { 0xBF, '#', '\'', 0 },
    { 0xC0, 0x00F6, 0x00D6, 0 },                          /* ö Ö */
    { 0xDB, 0x00DF, '?', '\\' },                          /* ß ? \ */
    { 0xDC, '^', 0x00B0, 0 },                             /* ^ ° */
    { 0xDD, 0x00B4, '`', 0 },                             /* ´ ` */
    { 0xDE, 0x00E4, 0x00C4, 0 },                          /* ä Ä */
    { 0xE2, '<', '>', '|' },
    /* number pad (NumLock on) */
    { 0x60, '0', '0', 0 }, { 0x61, '1', '1', 0 }, { 0x62, '2', '2', 0 }, { 0x63, '3', '3', 0 },
    { 0x64, '4', '4', 0 }, { 0x65, '5', '5', 0 }, { 0x66, '6', '6', 0 }, { 0x67, '7', '7', 0 },
    { 0x68, '8', '8', 0 }, { 0x69, '9', '9', 0 }, { 0x6A, '*', '*', 0 }, { 0x6B, '+', '+', 0 },
    { 0x6D, '-', '-', 0 }, { 0x6E, ',', ',', 0 }, { 0x6F, '/', '/', 0 },
};
#define NKEYS (sizeof keys / sizeof keys[0])

int de_vk_for_char(unsigned ch, int *mods)
{
    int m = -1, vk = -1;
    if (ch >= 'a' && ch <= 'z') { vk = ch - 'a' + 'A'; m = 0; }
    else if (ch >= 'A' && ch <= 'Z') { vk = ch; m = 1; }
    else {
        /* main keys come before the number pad, so digits map to the digit row */
        for (unsigned i = 0; i < NKEYS && vk < 0; i++) {
            if (keys[i].plain == ch) { vk = keys[i].vk; m = 0; }
            else if (keys[i].shift == ch) { vk = keys[i].vk; m = 1; }
            else if (keys[i].altgr == ch) { vk = keys[i].vk; m = 6; }
        }
    }
    if (mods) *mods = vk < 0 ? 0 : m;
    return vk;
}

unsigned de_char_for_vk(int vk, int shift, int altgr)
{
    for (unsigned i = 0; i < NKEYS; i++) {
        if (keys[i].vk != vk) continue;
        if (altgr) return keys[i].altgr;
        return shift ? keys[i].shift : keys[i].plain;
    }
    if (vk >= 'A' && vk <= 'Z' && !altgr) return shift ? (unsigned)vk : (unsigned)(vk - 'A' + 'a');
    return 0;
}
