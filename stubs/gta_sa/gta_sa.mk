# GTA:SA:MP stand-in (stubs/gta_sa): bin/gta_sa and the launcher stand-in bin/samp.exe.
# Included from stubs/Makefile (paths relative to stubs/).
GTA_SA_CFLAGS := -std=gnu11 -O2 -Wall -Wextra -fPIE -pie -pthread

all: bin/gta_sa bin/samp.exe

bin/gta_sa: gta_sa/gta_sa.c winapi/layout_de.c winapi/layout_de.h winapi/charset.c winapi/charset.h | bin
	$(CC) $(GTA_SA_CFLAGS) -o $@ $(filter %.c,$^)

bin/samp.exe: gta_sa/samp.exe | bin
	install -m 755 gta_sa/samp.exe $@
