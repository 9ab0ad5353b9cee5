/* Stand-in for the German keyboard layout of Windows (HKL 0x04070407): which virtual key types
 * which character. Shared by the Windows API stand-in (libuser32) and the GTA:SA:MP stand-in. */
#ifndef LAYOUT_DE_H
#define LAYOUT_DE_H

/* Virtual key that types ch (UTF-16 unit) and its modifiers in *mods (bits: 1 Shift, 2 Ctrl,
 * 4 Alt; AltGr = 6); -1 when no key types it. */
int de_vk_for_char(unsigned ch, int *mods);

/* Character typed by vk with Shift and/or AltGr held; 0 when none. */
unsigned de_char_for_vk(int vk, int shift, int altgr);

#endif
