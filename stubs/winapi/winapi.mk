# Windows API stand-in (stubs/winapi): libkernel32.so, libuser32.so, libwinmm.so in bin/.
# Included from stubs/Makefile (paths relative to stubs/).
WINAPI_CFLAGS := -std=gnu11 -O2 -Wall -Wextra -fPIC -fvisibility=hidden -pthread
WINAPI_LIBS := bin/libkernel32.so bin/libuser32.so bin/libwinmm.so
# Linked into each library (each rule compiles the .c files of its prerequisites).
WINAPI_COMMON := winapi/common.c winapi/charset.c winapi/winapi.h winapi/charset.h

all: $(WINAPI_LIBS)

bin/libkernel32.so: winapi/kernel32.c winapi/ini.c $(WINAPI_COMMON) | bin
	$(CC) $(WINAPI_CFLAGS) -shared -o $@ $(filter %.c,$^) -ldl

bin/libuser32.so: winapi/user32.c winapi/layout_de.c winapi/layout_de.h $(WINAPI_COMMON) | bin
	$(CC) $(WINAPI_CFLAGS) -shared -o $@ $(filter %.c,$^) -lX11

bin/libwinmm.so: winapi/winmm.c $(WINAPI_COMMON) | bin
	$(CC) $(WINAPI_CFLAGS) -shared -o $@ $(filter %.c,$^)
