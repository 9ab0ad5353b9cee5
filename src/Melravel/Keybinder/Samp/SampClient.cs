/*
 * Reads and writes SA-MP client state in the game process through the current session: chat,
 * dialogs, the checkpoint marker, own name and money. Each entry point fetches _game.Current,
 * resolves addresses as SampBase plus a per-version offset, and turns memory faults into false, an
 * empty string, 0 or null instead of exceptions. Two features patch client code in place.
 * BlockChatInput and UnblockChatInput swap the first bytes of the send routines, and
 * BeginSilentDialog and EndSilentDialog overwrite the instruction that sets the dialog's open
 * flag. Each pair is meant to be called in that order so the second call can write the saved bytes
 * back.
 */
using System;
using Melravel.Keybinder.App;
using Melravel.Keybinder.Game;

namespace Melravel.Keybinder.Samp
{
    // Lesen und Schreiben von Chat, Dialogen und Checkpoints des
    // SA-MP-Clients (Adressen je Version).
    internal sealed class SampClient
    {
        private readonly GameConnection _game;
        /// <summary>
        /// Original first two bytes of the say and command routines. They are captured on the first
        /// BlockChatInput only and then kept.
        /// </summary>
        private byte[] _sayOriginal;
        private byte[] _cmdOriginal;
        /// <summary>
        /// Session in which _dialogPatch was searched, so the search runs once per session object;
        /// _dialogPatch stays 0 when no unique match was found.
        /// </summary>
        private GameSession _dialogPatchSession;
        private uint _dialogPatch;
        /// <summary>
        /// True while the open-flag instruction is overwritten with NOPs.
        /// </summary>
        private bool _dialogBlocked;

        public SampClient(GameConnection game) => _game = game;

        public bool IsAvailable
        {
            get
            {
                var s = _game.Current; if (s == null) return false;
                // True only when a session exists and the chat info pointer is non-zero.
                return Try(() => s.Memory.ReadUInt32(s.SampBase + SampOffsets.Get(SampOffsets.ChatInfoPtr, s.SampVersion)) != 0);
            }
        }

        public bool AddChatMessage(string text)
        {
            var s = _game.Current; if (s == null) return false;
            return Try(() =>
            {
                var chat = s.Memory.ReadUInt32(s.SampBase + SampOffsets.Get(SampOffsets.ChatInfoPtr, s.SampVersion));
                if (chat == 0) return false;
                return s.Caller.Call(s.SampBase + SampOffsets.Get(SampOffsets.FuncAddToChatWindow, s.SampVersion), true, chat, text);
            });
        }

        public bool SendChat(string text)
        {
            var s = _game.Current; if (s == null || string.IsNullOrEmpty(text)) return false;
            // Text starting with "/" goes to the command routine and anything else to the say
            // routine, so "/help" is sent as a command.
            var table = text.StartsWith("/") ? SampOffsets.FuncSendCommand : SampOffsets.FuncSendSay;
            return Try(() => s.Caller.Call(s.SampBase + SampOffsets.Get(table, s.SampVersion), false, text));
        }

        public bool IsChatOpen
        {
            get
            {
                var session = _game.Current;
                if (session == null) return false;
                return Try(() =>
                {
                    // Uses the same pointer that MiscInfo returns and tests a version-specific
                    // field of that structure for non-zero.
                    var chat = session.Memory.ReadUInt32(session.SampBase + SampOffsets.Get(SampOffsets.InChatPtr, session.SampVersion));
                    return chat != 0 && session.Memory.ReadUInt32(chat + SampOffsets.Get(SampOffsets.InChatPtrOffset, session.SampVersion)) != 0;
                });
            }
        }

        public bool IsDialogOpen
        {
            get
            {
                var s = _game.Current; if (s == null) return false;
                return Try(() =>
                {
                    var d = s.Memory.ReadUInt32(s.SampBase + SampOffsets.Get(SampOffsets.DialogStructPtr, s.SampVersion));
                    return d != 0 && s.Memory.ReadUInt32(d + SampOffsets.DialogOpenOffset) != 0;
                });
            }
        }

        /// <summary>
        /// Address of the dialog structure, or 0 when none exists. Callers check for 0 and catch
        /// read faults themselves.
        /// </summary>
        private uint DialogStruct(GameSession s)
        {
            return s.Memory.ReadUInt32(s.SampBase + SampOffsets.Get(SampOffsets.DialogStructPtr, s.SampVersion));
        }

        public string DialogText
        {
            get
            {
                var s = _game.Current; if (s == null) return "";
                try
                {
                    var d = DialogStruct(s);
                    if (d == 0) return "";
                    var p = s.Memory.ReadUInt32(d + SampOffsets.DialogTextPtrOffset);
                    return p == 0 ? "" : s.Memory.ReadString(p, 4096);
                }
                catch (GameMemoryException) { return ""; }
            }
        }

        public int DialogIndex
        {
            get
            {
                var s = _game.Current; if (s == null) return 0;
                try
                {
                    var d = DialogStruct(s);
                    var info = d == 0 ? 0u : s.Memory.ReadUInt32(d + 28);
                    // Returns 1 plus the byte at offset 1091 of the structure found at d + 28, so
                    // a stored 0 comes back as 1. A value of 0 means no structure, no pointer or a
                    // failed read.
                    return info == 0 ? 0 : s.Memory.ReadByte(info + 1091) + 1;
                }
                catch (GameMemoryException) { return 0; }
            }
        }

        public string DialogCaption
        {
            get
            {
                var s = _game.Current; if (s == null) return "";
                try
                {
                    var d = DialogStruct(s);
                    return d == 0 ? "" : s.Memory.ReadString(d + SampOffsets.DialogCaptionOffset, 64);
                }
                catch (GameMemoryException) { return ""; }
            }
        }

        // Zeigt einen eigenen Dialog; Titel und Text werden auf die
        // Puffergroessen gekuerzt.
        public bool ShowDialog(int style, string caption, string text, string button1, string button2 = "", int id = 1)
        {
            var s = _game.Current; if (s == null) return false;
            // Caption and text are cut to 64 and 4095 characters, while the button strings go
            // through unchanged. Caption and text must be non-null.
            if (caption.Length > 64) caption = caption.Substring(0, 64);
            if (text.Length > 4095) text = text.Substring(0, 4095);
            return Try(() =>
            {
                var d = DialogStruct(s);
                if (d == 0) return false;
                return s.Caller.CallThis(s.SampBase + SampOffsets.Get(SampOffsets.FuncShowDialog, s.SampVersion),
                    d, (uint)id, (uint)style, caption, text, button1, button2, 1u);
            });
        }

        private uint MiscInfo(GameSession s)
        {
            return s.Memory.ReadUInt32(s.SampBase + SampOffsets.Get(SampOffsets.InChatPtr, s.SampVersion));
        }

        // Eigene Kontrollpunktmarke (SetCheckpoint) mit anschliessend
        // gesetztem Aktiv-Flag.
        public bool SetCheckpoint(float x, float y, float z, float size)
        {
            var s = _game.Current; if (s == null) return false;
            return Try(() =>
            {
                // Uses the structure pointer stored at InChatPtr, the same one IsChatOpen reads.
                var misc = MiscInfo(s);
                if (misc == 0) return false;
                // Position and extent are three floats each in native byte order. The extent
                // repeats size on every axis, so size 5 gives a 5x5x5 box.
                var position = new byte[12];
                var extent = new byte[12];
                Buffer.BlockCopy(new[] { x, y, z, }, 0, position, 0, 12);
                Buffer.BlockCopy(new[] { size, size, size, }, 0, extent, 0, 12);
                if (!s.Caller.CallThis(s.SampBase + SampOffsets.Get(SampOffsets.FuncSetCheckpoint, s.SampVersion), misc, position, extent))
                    return false;
                // The 32-bit active flag is written only after the client call has succeeded.
                s.Memory.Write(misc + SampOffsets.Get(SampOffsets.CheckpointActive, s.SampVersion), BitConverter.GetBytes(1));
                return true;
            });
        }

        public bool DisableCheckpoint()
        {
            var s = _game.Current; if (s == null) return false;
            return Try(() =>
            {
                var misc = MiscInfo(s);
                if (misc == 0) return false;
                // Clears only the active flag; the stored position and extent are not touched.
                s.Memory.Write(misc + SampOffsets.Get(SampOffsets.CheckpointActive, s.SampVersion), BitConverter.GetBytes(0));
                return true;
            });
        }

        // Eigener Spielername.
        public string PlayerName
        {
            get
            {
                var session = _game.Current;
                if (session == null) return "";
                try
                {
                    return session.Memory.ReadString(
                        session.SampBase + SampOffsets.Get(SampOffsets.Username, session.SampVersion), 25);
                }
                catch (GameMemoryException) { return ""; }
            }
        }

        // Geldstand (versionsfest).
        public int? Money
        {
            get
            {
                var s = _game.Current;
                if (s == null) return null;
                try { return s.Memory.ReadInt32(GtaAddresses.Money); }
                catch (GameMemoryException) { return null; }
            }
        }

        // Sperrt das Senden von Chat und Befehlen, indem beide
        // Routinen sofort zurueckkehren.
        public bool BlockChatInput()
        {
            var s = _game.Current; if (s == null) return false;
            return Try(() =>
            {
                var say = s.SampBase + SampOffsets.Get(SampOffsets.FuncSendSay, s.SampVersion);
                var cmd = s.SampBase + SampOffsets.Get(SampOffsets.FuncSendCommand, s.SampVersion);
                // Only the first call stores the original bytes, so a repeated block does not save
                // already patched bytes as originals.
                if (_sayOriginal == null) { _sayOriginal = s.Memory.Read(say, 2); _cmdOriginal = s.Memory.Read(cmd, 2); }
                // 0xC2 0x04 is the x86 instruction "ret 4", so each routine returns at once and
                // pops one 4-byte argument.
                var ret = new byte[] { 0xC2, 0x04 }; // ret 4
                s.Memory.Write(say, ret);
                s.Memory.Write(cmd, ret);
                return true;
            });
        }

        // Stellt die gesicherten Anfangsbytes wieder her.
        public bool UnblockChatInput()
        {
            // Returns false unless BlockChatInput has stored originals. The originals are kept
            // afterwards, so blocking again later still works.
            var s = _game.Current; if (s == null || _sayOriginal == null) return false;
            return Try(() =>
            {
                s.Memory.Write(s.SampBase + SampOffsets.Get(SampOffsets.FuncSendSay, s.SampVersion), _sayOriginal);
                s.Memory.Write(s.SampBase + SampOffsets.Get(SampOffsets.FuncSendCommand, s.SampVersion), _cmdOriginal);
                return true;
            });
        }

        // Sperre des Dialogs: In ShowDialog wird die einzige Stelle
        // gesucht, die das Offen-Flag setzt (mov dword ptr [esi+28h],1).
        // Wird sie ueberschrieben, erscheint kein Fenster.
        private static readonly byte[] DialogOpenCode = { 0xC7, 0x46, 0x28, 0x01, 0x00, 0x00, 0x00 };
        /// <summary>
        /// Scans the first 0x800 bytes of ShowDialog for the 7-byte instruction and accepts it only
        /// when it occurs exactly once; zero or several hits leave 0. The result, 0 included, is
        /// cached per session object and logged once per search. A read fault after the session is
        /// recorded leaves 0 cached for that session.
        /// </summary>
        private uint FindDialogPatch(GameSession s)
        {
            if (ReferenceEquals(_dialogPatchSession, s)) return _dialogPatch;
            _dialogPatchSession = s;
            _dialogPatch = 0;
            var func = s.SampBase + SampOffsets.Get(SampOffsets.FuncShowDialog, s.SampVersion);
            var code = s.Memory.Read(func, 0x800);
            var found = -1;
            var count = 0;
            for (var i = 0; i + DialogOpenCode.Length <= code.Length; i++)
            {
                var j = 0;
                for (; j < DialogOpenCode.Length && code[i + j] == DialogOpenCode[j]; j++) { }
                if (j == DialogOpenCode.Length) { found = i; count++; }
            }
            if (count == 1) _dialogPatch = func + (uint)found;
            Log.Info(count == 1
                ? "Dialog-Sperre: ShowDialog + 0x" + found.ToString("X")
                : "Dialog-Sperre nicht verfuegbar (" + count + " Treffer) - Dialoge werden sichtbar gelesen");
            return _dialogPatch;
        }

        public bool SilentDialogAvailable
        {
            get
            {
                var s = _game.Current; if (s == null) return false;
                return Try(() => FindDialogPatch(s) != 0);
            }
        }

        // Sperre starten: vorhandenen Dialogtext leeren und das
        // Setzen des Offen-Flags mit NOPs ueberschreiben.
        public bool BeginSilentDialog()
        {
            // Returns false while a dialog is already open.
            var s = _game.Current; if (s == null || IsDialogOpen) return false;
            return Try(() =>
            {
                var patch = FindDialogPatch(s);
                var structAddr = DialogStruct(s);
                if (patch == 0 || structAddr == 0) return false;
                var textPtr = s.Memory.ReadUInt32(structAddr + SampOffsets.DialogTextPtrOffset);
                // Writing one 0 byte at the start of the old text buffer turns it into an empty
                // string, so DialogText reads empty until the client writes new text.
                if (textPtr != 0) s.Memory.Write(textPtr, new byte[] { 0 });
                // Seven NOPs cover exactly the 7-byte mov, so the instructions around it stay
                // aligned.
                s.Memory.Write(patch, new byte[] { 0x90, 0x90, 0x90, 0x90, 0x90, 0x90, 0x90 });
                _dialogBlocked = true;
                return true;
            });
        }

        // Sperre beenden: urspruenglichen Code wiederherstellen.
        public void EndSilentDialog()
        {
            var s = _game.Current;
            // Restores only while the block is active and the current session is the one the patch
            // was found in.
            if (!_dialogBlocked || s == null || !ReferenceEquals(s, _dialogPatchSession) || _dialogPatch == 0) return;
            // _dialogBlocked is cleared only after a successful write, so a failed restore can be
            // tried again.
            if (Try(() => { s.Memory.Write(_dialogPatch, DialogOpenCode); return true; }))
                _dialogBlocked = false;
        }

        /// <summary>
        /// Only GameMemoryException is caught; any other exception reaches the caller.
        /// </summary>
        private static bool Try(Func<bool> action)
        {
            try { return action(); } catch (GameMemoryException) { return false; }
        }
    }
}
