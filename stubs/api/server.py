#!/usr/bin/env python3
"""Stand-in for the binder's web API, its update source and its sound source.

The binder calls its maker's web API (securekey.php, messages, active users, enemies, zones,
GK entries, command list, changelog, gang fight reports), downloads updates and the in-game menu
DLL from its update URL and its four sounds from a sound URL. None of these servers exist here,
so this one plain HTTP server (Python 3 standard library) answers all of them on 127.0.0.1:

    python3 stubs/api/server.py [PORT] [--updates DIR] [--data FILE]

PORT defaults to 8765. Settings.ini points the binder at it:
    [Update]
    Url=http://127.0.0.1:8765/
    SoundUrl=http://127.0.0.1:8765/sounds/

Messages, active users and reported enemies are kept in memory while the server runs; zones,
GK entries, the command list, the changelog, the enemy key and the skin table come from
data.json beside this file. Update files (version.txt, Melravel.exe, ingame-version.txt,
MelravelIngame.dll) come from the updates folder. The server also acts as
a plain-http proxy (http_proxy=http://127.0.0.1:PORT) for the one foreign file the VB Keybinder
downloads: http://downloads.example/dl/Programme/changelog.txt.
Every request is logged to stdout as one line.
"""

import argparse
import email.utils
import io
import json
import math
import os
import secrets
import struct
import sys
import threading
import time
import wave
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import parse_qs, unquote, urlsplit

HERE = os.path.dirname(os.path.abspath(__file__))

# Foreign files answered when the server is used as http proxy: (host, path) -> data key.
PROXIED = {("downloads.example", "/dl/Programme/changelog.txt"): "changelog"}

# The four sounds and their tones (Hz).
SOUNDS = {"full.wav": 880, "she.wav": 660, "enemy.wav": 440, "hitsound.wav": 1320}

# The stand-in menu DLL file, served when the updates folder has no MelravelIngame.dll.
# The Windows API stand-in's LoadLibraryW only needs a file of that name to exist.
INGAME_DLL = b"stand-in menu DLL\n"


def tone(freq, seconds=0.2, rate=22050):
    """A short 16-bit mono sine tone as a RIFF/WAVE file."""
    buf = io.BytesIO()
    with wave.open(buf, "wb") as w:
        w.setnchannels(1)
        w.setsampwidth(2)
        w.setframerate(rate)
        n = int(seconds * rate)
        w.writeframes(b"".join(
            struct.pack("<h", int(12000 * math.sin(2 * math.pi * freq * i / rate))) for i in range(n)))
    return buf.getvalue()


class State:
    """What the API keeps between calls."""

    def __init__(self, data):
        self.lock = threading.Lock()
        self.data = data
        self.keys = set()                 # keys handed out by securekey.php
        self.messages = []                # {"id", "sender", "message"}
        self.active = {}                  # name -> last report (time.time())
        self.enemies = {}                 # lower-case name -> {"gegnername", "fraktion"}
        for e in data.get("enemies", []):
            self.enemies[e["gegnername"].lower()] = dict(e)
        self.skin_faction = {}
        for faction, skins in data.get("skin_factions", {}).items():
            for skin in skins:
                self.skin_faction.setdefault(str(skin), faction)   # first list wins

    def changelog(self, n=None):
        entries = self.data.get("changelog", [])
        if n is not None:
            entries = entries[:n]
        parts = []
        for e in entries:
            lines = ["Version %s (%s)" % (e.get("version", ""), e.get("datum", ""))]
            lines += ["- " + c for c in e.get("aenderungen", [])]
            parts.append("\n".join(lines))
        return "\n\n".join(parts) + "\n"


class Handler(BaseHTTPRequestHandler):
    server_version = "ApiStandIn/1.0"
    state = None        # State
    updates = None      # folder of the update files
    port = 0
    dll_mtime = 0.0

    # --- plumbing -----------------------------------------------------------------------------

    def log_message(self, fmt, *args):
        pass            # one line per request is printed in log_line instead

    def send(self, status, body, ctype="text/plain; charset=utf-8", mtime=None):
        if isinstance(body, str):
            body = body.encode("utf-8")
        self.send_response(status)
        self.send_header("Content-Type", ctype)
        self.send_header("Content-Length", str(len(body)))
        if mtime is not None:
            self.send_header("Last-Modified", email.utils.formatdate(mtime, usegmt=True))
        self.end_headers()
        if self.command != "HEAD":
            self.wfile.write(body)
        self._logged = (status, len(body))

    def send_json(self, value):
        self.send(200, json.dumps(value, ensure_ascii=False), "application/json; charset=utf-8")

    def do_GET(self, form=""):
        self._logged = None
        self._form = form
        try:
            self.route()
        except Exception as ex:     # keep serving; show the failure in the log
            self.send(500, "Fehler: %s\n" % ex)
        self.log_line()

    do_HEAD = do_GET

    def do_POST(self):
        length = int(self.headers.get("Content-Length") or 0)
        self.do_GET(self.rfile.read(length).decode("utf-8", "replace") if length else "")

    def do_CONNECT(self):
        # https through the proxy is not offered.
        self._logged = None
        self._form = ""
        self.send(501, "Nur http\n")
        self.log_line()

    def log_line(self):
        status, size = self._logged or ("-", 0)
        extra = (" [" + unquote(self._form) + "]") if self._form else ""
        print("%s %s %s %s%s -> %s %d" % (time.strftime("%H:%M:%S"), self.client_address[0], self.command,
                                          unquote(self.path), extra, status, size), flush=True)

    # --- routing ------------------------------------------------------------------------------

    def route(self):
        target = self.path
        if target.startswith("http://") or target.startswith("https://"):
            # Absolute URL: the server is used as http proxy.
            u = urlsplit(target)
            local = u.hostname in ("127.0.0.1", "localhost") and (u.port or 80) == self.port
            if not local:
                key = PROXIED.get(((u.hostname or "").lower(), u.path))
                if key == "changelog":
                    return self.send(200, self.state.changelog())
                return self.send(404, "Nicht gefunden\n")
            target = u.path + ("?" + u.query if u.query else "")
        u = urlsplit(target)
        path = unquote(u.path)
        q = {k: v[-1] for k, v in parse_qs(u.query, keep_blank_values=True).items()}
        if self._form:
            q.update({k: v[-1] for k, v in parse_qs(self._form, keep_blank_values=True).items()})

        name = path.lstrip("/")
        api = getattr(self, "api_" + name.replace(".php", "").lower(), None) if name.endswith(".php") else None
        if api is not None:
            return api(q)
        if name == "Befehle.txt":
            return self.send(200, "".join("%s=%s\n" % kv for kv in self.state.data.get("befehle", {}).items()))
        if name.startswith("sounds/") and name[len("sounds/"):] in SOUNDS:
            return self.send(200, tone(SOUNDS[name[len("sounds/"):]]), "audio/wav")
        return self.update_file(name)

    def update_file(self, name):
        """Files of the update folder; MelravelIngame.dll falls back to the stand-in menu DLL."""
        if name and "/" not in name and not name.startswith("."):
            path = os.path.join(self.updates, name)
            if os.path.isfile(path):
                with open(path, "rb") as f:
                    body = f.read()
                ctype = "text/plain; charset=utf-8" if name.endswith(".txt") else "application/octet-stream"
                return self.send(200, body, ctype, mtime=os.path.getmtime(path))
            if name == "MelravelIngame.dll":
                return self.send(200, INGAME_DLL, "application/octet-stream", mtime=self.dll_mtime)
        return self.send(404, "Nicht gefunden\n")

    # --- API ----------------------------------------------------------------------------------

    def key_ok(self, q):
        with self.state.lock:
            return q.get("securekey", "") in self.state.keys

    def need(self, q, *names):
        missing = [n for n in names if not q.get(n, "").strip()]
        if missing:
            self.send(400, "Fehler: Parameter fehlt: %s\n" % ", ".join(missing))
        return not missing

    def denied(self):
        self.send(403, "Fehler: ungültiger securekey\n")

    def api_securekey(self, q):
        key = secrets.token_hex(16)
        with self.state.lock:
            self.state.keys.add(key)
        self.send(200, key)

    def api_get_latest_message_id(self, q):
        with self.state.lock:
            latest = self.state.messages[-1]["id"] if self.state.messages else 0
        self.send(200, str(latest))

    def api_add_message(self, q):
        if not self.need(q, "sender", "message"):
            return
        if not self.key_ok(q):
            return self.denied()
        with self.state.lock:
            msg_id = (self.state.messages[-1]["id"] if self.state.messages else 0) + 1
            self.state.messages.append({"id": msg_id, "sender": q["sender"].strip(), "message": q["message"].strip()})
        self.send(200, "1")

    def api_get_newmessages(self, q):
        if not self.key_ok(q):
            return self.denied()
        try:
            last = int(q.get("last_id", "0") or 0)
        except ValueError:
            return self.send(400, "Fehler: last_id ist keine Zahl\n")
        own = q.get("username", "").strip().lower()
        with self.state.lock:
            # The own messages are left out: the binder shows them itself when sending.
            rows = [m for m in self.state.messages if m["id"] > last and m["sender"].lower() != own]
        self.send_json(rows)

    def api_update_active_user(self, q):
        if not self.need(q, "name"):
            return
        if not self.key_ok(q):
            return self.denied()
        with self.state.lock:
            self.state.active[q["name"].strip()] = time.time()
        self.send(200, "1")

    def api_get_active_users(self, q):
        since = time.time() - 60 * float(self.state.data.get("active_minutes", 5))
        with self.state.lock:
            names = sorted(n for n, t in self.state.active.items() if t >= since)
        self.send_json(names)

    def api_enemys(self, q):
        if not self.need(q, "name", "fraktion"):
            return
        if q.get("securekey", "") != self.state.data.get("enemy_key", ""):
            return self.denied()
        name = q["name"].strip()
        skin = q["fraktion"].strip()
        with self.state.lock:
            # The binder sends the skin number; it is stored as the faction of that skin.
            faction = self.state.skin_faction.get(skin, skin)
            self.state.enemies[name.lower()] = {"gegnername": name, "fraktion": faction}
        self.send(200, "1")

    def api_enemylist(self, q):
        if not self.key_ok(q):
            return self.denied()
        with self.state.lock:
            rows = list(self.state.enemies.values())
        self.send_json(rows)

    def api_getcurrentzones(self, q):
        self.send_json(self.state.data.get("zones", []))

    def api_gk(self, q):
        if not self.need(q, "gk"):
            return
        gk = q["gk"].strip()
        entries = self.state.data.get("gk", {})
        text = entries.get(gk)
        if text is None:
            text = self.state.data.get("gk_unknown", "Zu GK {gk} gibt es keinen Eintrag.").replace("{gk}", gk)
        self.send(200, text)

    def api_changelog(self, q):
        try:
            n = int(q["n"]) if q.get("n", "").strip() else None
        except ValueError:
            return self.send(400, "Fehler: n ist keine Zahl\n")
        self.send(200, self.state.changelog(n))

    def api_gfmessage(self, q):
        # Gang fight report: *Gangfight* <gang> startet einen Angriff auf das Gebiet <gebiet> von <fraktion>.
        if not self.need(q, "gang", "gebiet", "fraktion"):
            return
        self.send(200, "1")

    def api_vfmessage(self, q):
        # Quarter fight report: Es ist ein Viertelfight in <zone> ausgebrochen.
        if not self.need(q, "zone"):
            return
        self.send(200, "1")


def main():
    p = argparse.ArgumentParser(description="Stand-in for the binder's web API, update and sound source.")
    p.add_argument("port", nargs="?", type=int, default=8765, help="port on 127.0.0.1 (default 8765)")
    p.add_argument("--updates", default=os.path.join(HERE, "updates"),
                   help="folder with version.txt, Melravel.exe, MelravelIngame.dll (default stubs/api/updates)")
    p.add_argument("--data", default=os.path.join(HERE, "data.json"), help="data file (default stubs/api/data.json)")
    args = p.parse_args()

    with open(args.data, encoding="utf-8") as f:
        data = json.load(f)
    Handler.state = State(data)
    Handler.updates = os.path.abspath(args.updates)
    Handler.dll_mtime = os.path.getmtime(os.path.abspath(__file__))
    httpd = ThreadingHTTPServer(("127.0.0.1", args.port), Handler)
    httpd.daemon_threads = True
    Handler.port = httpd.server_address[1]
    print("API stand-in ready on http://127.0.0.1:%d/ (updates: %s, data: %s)"
          % (Handler.port, Handler.updates, os.path.abspath(args.data)), flush=True)
    try:
        httpd.serve_forever()
    except KeyboardInterrupt:
        pass


if __name__ == "__main__":
    sys.exit(main())
