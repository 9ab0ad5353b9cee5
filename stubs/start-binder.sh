#!/usr/bin/env bash
# Starts the MELRAVEL-Binder under Mono against the stand-ins of stubs/: the Windows API stand-in
# (stubs/bin/lib*.so), the web API stand-in (stubs/api/server.py on port 8765, started here unless
# something already listens there; it keeps running) and a run folder stubs/run/ holding the built
# binder with stubs/Settings.ini beside it. Start the game stand-in stubs/bin/gta_sa in another
# terminal (same WINSTUB_DIR and HOME). Build first (./build.sh).
set -euo pipefail
stubs=$(cd "$(dirname "$0")" && pwd)
run="$stubs/run"
mkdir -p "$run"
cp "$stubs/../src/Melravel/bin/Debug/net48/"* "$run/"
[ -f "$run/Settings.ini" ] || cp "$stubs/Settings.ini" "$run/"
export WINSTUB_DIR=${WINSTUB_DIR:-/tmp/winstub} LD_LIBRARY_PATH="$stubs/bin" \
    MONO_CONFIG="$stubs/bin/mono.config" MONO_IOMAP=all
if ! (exec 3<>/dev/tcp/127.0.0.1/8765) 2>/dev/null; then
    python3 "$stubs/api/server.py" 8765 > "$run/api.log" 2>&1 &
    echo "API stand-in: PID $!, log $run/api.log"
fi
if [ -n "${DISPLAY:-}" ]; then exec mono "$run/Melravel.exe" "$@"; fi
exec xvfb-run -a -s "-screen 0 1280x1024x24" mono "$run/Melravel.exe" "$@"
