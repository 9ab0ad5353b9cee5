/*
 * Provides the tray-resident window and the launcher for the native menu window. MainForm keeps
 * itself hidden until the tray's log item permits showing it. It displays a connection status line
 * and a rolling log, marshals calls from other threads onto its own thread, hides instead of
 * closing, and answers two registered window messages that open the menu or restart the binder.
 * MenuWindow loads MelravelIngame.dll into the binder's own process on an STA thread and calls its
 * exported open function, which returns only when the window closes. Only one such thread runs at
 * a time; opens during that time go to the running window, and closing a window that was actually
 * shown shuts the binder down.
 */
using System;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using Melravel.Keybinder.Chat;
using Melravel.Keybinder.Config;
using Melravel.Keybinder.Features;
using Melravel.Keybinder.Stats;

namespace Melravel.Keybinder.App
{
    /// <summary>
    /// Visible part of the binder. Stays hidden in the tray until the user asks for it;
    /// it shows the connection status and the log and opens the menu.
    /// </summary>
    internal sealed class MainForm : Form
    {
        public MainForm(string version)
        {
            Text = "MELRAVEL-Binder " + version;
            Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath);
            ClientSize = new Size(640, 360);
            MinimumSize = new Size(420, 240);
            StartPosition = FormStartPosition.CenterScreen;

            // Created with Dock Top, but re-docked to Fill inside the top panel a few lines below.
            _status = new Label
            {
                Dock = DockStyle.Top,
                Height = 32,
                Padding = new Padding(8, 0, 8, 0),
                TextAlign = ContentAlignment.MiddleLeft,
                Font = new Font(Font.FontFamily, 10, FontStyle.Bold),
                Text = "Starte ...",
            };
            _log = new ListBox
            {
                Dock = DockStyle.Fill,
                IntegralHeight = false,
                HorizontalScrollbar = true,
                Font = new Font(FontFamily.GenericMonospace, 9),
            };
            var open = new Button
            {
                Dock = DockStyle.Right,
                Width = 150,
                Text = "Menü öffnen",
                FlatStyle = FlatStyle.System,
            };
            open.Click += (_, _) => OpenMenu();
            var top = new Panel { Dock = DockStyle.Top, Height = 36, Padding = new Padding(0, 2, 4, 2) };
            _status.Dock = DockStyle.Fill;
            top.Controls.Add(_status);
            top.Controls.Add(open);
            // The log is added before the top panel; WinForms lays out the last-added docked
            // control first, so the panel takes the top strip and the log fills the rest.
            Controls.Add(_log);
            Controls.Add(top);

            var menu = new ContextMenuStrip();
            // The bold item marks the same action that a left click on the tray icon performs.
            var openItem = menu.Items.Add("Menü öffnen", null, (_, _) => OpenMenu());
            openItem.Font = new Font(openItem.Font, FontStyle.Bold);
            menu.Items.Add("Log anzeigen", null, (_, _) => ShowFromTray());
            menu.Items.Add(new ToolStripSeparator());
            // Setting _exiting first lets OnFormClosing pass this close through instead of hiding
            // the form.
            menu.Items.Add("Beenden", null, (_, _) => { _exiting = true; Close(); });

            _tray = new NotifyIcon
            {
                Icon = Icon,
                Text = "MELRAVEL-Binder",
                ContextMenuStrip = menu,
                Visible = true,
            };
            _tray.MouseClick += (_, e) => { if (e.Button == MouseButtons.Left) OpenMenu(); };

            // Ready may be raised off the UI thread, so the balloon is shown through BeginInvoke;
            // an InvalidOperationException while the handle is gone is ignored.
            UpdateFeature.Ready += newVersion =>
            {
                if (IsDisposed) return;
                try
                {
                    BeginInvoke(new Action(() => _tray.ShowBalloonTip(8000, "MELRAVEL-Binder - Update " + newVersion,
                        "Klicke hier, um es jetzt zu installieren (der Binder startet kurz neu). Sonst beim nächsten Start.",
                        ToolTipIcon.Info)));
                }
                catch (InvalidOperationException) { }
            };
            _tray.BalloonTipClicked += (_, _) =>
            {
                // Shuts down only when an update is pending and InstallNow reports that the
                // install started.
                if (Updater.Pending != null && Updater.InstallNow()) Program.Shutdown();
            };

            // The menu window has its own message loop; when it closes, the binder's job is
            // done and the process should not stay in the tray.
            MenuWindow.Closed += () =>
            {
                Log.Info("Menü geschlossen - Binder wird beendet");
                Program.Shutdown();
            };
        }

        /// <summary>
        /// Registered message IDs are the same for every process that registers the same name, so
        /// another process can post these to this window. Registration returns 0 on failure, which
        /// WndProc checks before comparing.
        /// </summary>
        private static readonly int RestartMessage = RegisterWindowMessageW("MELRAVEL_KEYBINDER_RESTART");
        public static readonly int OpenMenuMessage = RegisterWindowMessageW("MELRAVEL_KEYBINDER_OPENMENU");

        protected override void WndProc(ref Message m)
        {
            if (OpenMenuMessage != 0 && m.Msg == OpenMenuMessage) { OpenMenu(); return; }
            if (RestartMessage != 0 && m.Msg == RestartMessage)
            {
                Log.Info("Neustart aus dem Menü");
                Program.Restart();
                return;
            }
            base.WndProc(ref m);
        }

        [DllImport("user32.dll", CharSet = CharSet.Unicode)]
        private static extern int RegisterWindowMessageW(string name);

        private readonly Label _status;
        private readonly ListBox _log;
        private readonly NotifyIcon _tray;
        private bool _allowShow;
        private bool _exiting;

        private const int MaxLogLines = 500;

        /// <summary>
        /// Until _allowShow is set, every request to show is turned into a hide. The handle is
        /// still created, so InvokeRequired, BeginInvoke and the registered messages work before
        /// the form has ever been shown.
        /// </summary>
        protected override void SetVisibleCore(bool value)
        {
            // Keep it hidden until a real user action asks for it.
            if (!_allowShow)
            {
                if (!IsHandleCreated) CreateHandle();
                value = false;
            }
            base.SetVisibleCore(value);
        }

        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            // Minimizing sends the window back to the tray.
            if (WindowState == FormWindowState.Minimized) Hide();
        }

        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            // The X button and Alt+F4 only hide it; the process has to survive for GTA.
            if (e.CloseReason == CloseReason.UserClosing && !_exiting)
            {
                // Other close reasons, such as Windows shutdown or the Beenden item, fall through
                // and really close.
                e.Cancel = true;
                Hide();
                return;
            }
            base.OnFormClosing(e);
        }

        /// <summary>
        /// Callable from any thread; a call off the UI thread is re-posted to it. The tray tooltip
        /// is cut to 63 characters, and the 18-character prefix "MELRAVEL-Binder – " leaves 45
        /// characters for the status text.
        /// </summary>
        public void SetStatus(string text, bool ok)
        {
            if (InvokeRequired) { BeginInvoke(new Action(() => SetStatus(text, ok))); return; }
            _status.Text = text;
            _status.ForeColor = ok ? Color.FromArgb(0, 128, 0) : Color.FromArgb(170, 60, 0);
            var tip = "MELRAVEL-Binder – " + text;
            _tray.Text = tip.Length > 63 ? tip.Substring(0, 63) : tip;
        }

        public void AddLog(string line)
        {
            if (IsDisposed) return;
            if (InvokeRequired)
            {
                try { BeginInvoke(new Action(() => AddLog(line))); }
                catch (InvalidOperationException) { /* window shutting down */ }
                return;
            }
            _log.Items.Add(line);
            while (_log.Items.Count > MaxLogLines) _log.Items.RemoveAt(0);
            _log.TopIndex = _log.Items.Count - 1;
        }

        private void ShowFromTray()
        {
            // Must be set before Show, otherwise SetVisibleCore would force the form hidden again.
            _allowShow = true;
            Show();
            WindowState = FormWindowState.Normal;
            Activate();
        }

        /// <summary>Opens the native menu window.</summary>
        public static void OpenMenu(string page = "") => MenuWindow.Open(page);

        /// <summary>
        /// Disposing the tray icon removes it from the notification area.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing) _tray.Dispose();
            base.Dispose(disposing);
        }
    }

    /// <summary>
    /// Opens the menu window exported by <c>MelravelIngame.dll</c>, loaded into the binder's
    /// own process. Runs on its own STA thread, so the tray code keeps the main thread.
    /// </summary>
    internal static class MenuWindow
    {
        /// <summary>
        /// Both delegates match stdcall exports that take one UTF-16 string. For the open function,
        /// a return of 0 means the window was shown and 1 means it failed.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.StdCall, CharSet = CharSet.Unicode)]
        private delegate int OpenMenuWindowFn(string page);
        [UnmanagedFunctionPointer(CallingConvention.StdCall, CharSet = CharSet.Unicode)]
        private delegate void SetNameFn(string name);
        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        private static extern IntPtr LoadLibraryW(string path);
        [DllImport("kernel32.dll", SetLastError = true)]
        private static extern bool FreeLibrary(IntPtr module);
        [DllImport("kernel32.dll", CharSet = CharSet.Ansi)]
        private static extern IntPtr GetProcAddress(IntPtr module, string name);

        /// <summary>
        /// Loaded from the binder's base directory into the binder's own process.
        /// </summary>
        private const string DllName = "MelravelIngame.dll";

        /// <summary>Update source used to fetch the DLL when it is missing.</summary>
        public static Func<string>? UpdateUrl;
        /// <summary>Called on every open so the window shows the player's name.</summary>
        public static Func<string>? PlayerName;
        /// <summary>Raised when the window was actually on screen and is closed again.</summary>
        public static event Action? Closed;

        /// <summary>
        /// CompareExchange lets exactly one caller move _open from 0 to 1 and start the thread.
        /// Later callers forward the page to the running window through _current. _current is still
        /// null until the export has been resolved, so a call in that short span is dropped.
        /// </summary>
        public static void Open(string page = "")
        {
            if (Interlocked.CompareExchange(ref _open, 1, 0) != 0)
            {
                _current?.Invoke(page);
                return;
            }
            // A background thread does not keep the process alive; the STA apartment suits a
            // thread that owns a window.
            var thread = new Thread(() => Show(page)) { IsBackground = true, Name = "Menue-Fenster" };
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
        }

        /// <param name="page">Anchor for a sub menu, e.g. "upgrades" to go straight to the shop.</param>
        private static void Show(string page)
        {
            IntPtr module = IntPtr.Zero;
            try
            {
                var path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, DllName);
                // A missing DLL triggers one download attempt; if it is still missing, the menu is
                // not opened.
                if (!File.Exists(path)) Updater.EnsureIngameDll(UpdateUrl?.Invoke());
                if (!File.Exists(path))
                {
                    Log.Info("Menü-Fenster: MelravelIngame.dll fehlt im Binder-Ordner");
                    return;
                }
                module = LoadLibraryW(path);
                if (module == IntPtr.Zero) { Log.Info($"Menü-Fenster: MelravelIngame.dll konnte nicht geladen werden (Fehler {Marshal.GetLastWin32Error()})"); return; }
                // The decorated stdcall name, with @4 for one pointer-sized argument, is tried
                // first, then the plain export name.
                var address = GetProcAddress(module, "_MelravelOpenMenuWindow@4");
                if (address == IntPtr.Zero) address = GetProcAddress(module, "MelravelOpenMenuWindow");
                // Without the open export the DLL cannot show the window, so the attempt ends here
                // and is logged.
                if (address == IntPtr.Zero) { Log.Info("Menü-Fenster: MelravelIngame.dll ist zu alt (GTA einmal neu starten, damit die neue DLL eingesetzt wird)"); return; }
                var nameAddress = GetProcAddress(module, "_MelravelSetMenuPlayerName@4");
                if (nameAddress == IntPtr.Zero) nameAddress = GetProcAddress(module, "MelravelSetMenuPlayerName");
                var name = PlayerName?.Invoke() ?? "";
                // The name is passed only when the export exists and the name is not empty.
                if (nameAddress != IntPtr.Zero && name.Length > 0)
                    ((SetNameFn)Marshal.GetDelegateForFunctionPointer(nameAddress, typeof(SetNameFn)))(name);
                _current = (OpenMenuWindowFn)Marshal.GetDelegateForFunctionPointer(address, typeof(OpenMenuWindowFn));
                // Blocks this thread until the window closes.
                var rc = _current(page ?? "");
                // Only a return of 0 counts as shown; codes other than 0 and 1 are neither logged
                // nor treated as shown.
                _wasShown = rc == 0;
                if (rc == 1) Log.Info("Menü-Fenster konnte nicht geöffnet werden (Details in MelravelMenu.log)");
            }
            catch (Exception ex) { Log.Error("Menü-Fenster", ex); }
            finally
            {
                // Cleared before FreeLibrary, so later Open calls find no delegate pointing into
                // the released module.
                _current = null;
                if (module != IntPtr.Zero) FreeLibrary(module);
                // Reset after cleanup so the next Open starts a fresh thread.
                Interlocked.Exchange(ref _open, 0);
                // Read and reset together, so Closed fires only for a window that was shown. An
                // exception from a handler is logged instead of escaping the thread.
                var wasShown = _wasShown;
                _wasShown = false;
                try { if (wasShown) Closed?.Invoke(); } catch (Exception ex) { Log.Error("Menü geschlossen", ex); }
            }
        }

        private static bool _wasShown;
        private static int _open;
        private static OpenMenuWindowFn? _current;
    }
}
