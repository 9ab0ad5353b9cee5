using System;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using Melravel.Keybinder.App;
using Melravel.Keybinder.Config;
using Melravel.Keybinder.Features;

namespace Melravel.Keybinder
{
    /// <summary>
    /// Start of the binder: one instance in the tray; "--selftest &lt;file&gt;" runs the self-test
    /// instead and exits with its result.
    /// </summary>
    internal static class Program
    {
        private const string MutexName = "MELRAVEL_KEYBINDER";
        private static readonly IntPtr HWND_BROADCAST = new IntPtr(0xFFFF);

        [DllImport("user32.dll", SetLastError = true, EntryPoint = "PostMessageW")]
        private static extern bool PostMessage(IntPtr window, int message, IntPtr wParam, IntPtr lParam);

        private static string[] _args = new string[0];
        private static Mutex _mutex;
        private static MainForm _form;
        private static BinderApp _app;

        [STAThread]
        private static int Main(string[] args)
        {
            _args = args;
            var dir = AppDomain.CurrentDomain.BaseDirectory;
            var ini = new IniFile(Path.Combine(dir, "Settings.ini"));

            if (args.Length >= 2 && args[0] == "--selftest")
            {
                // Loading the settings points the API at [Update] Url for the checks.
                new Settings(ini);
                return SelfTest.Run(args[1]);
            }

            // Only the handle matters, not ownership, so Restart can close it from any thread.
            bool first;
            _mutex = new Mutex(false, MutexName, out first);
            if (!first)
            {
                // A binder is already running: let it open the menu and end here.
                if (MainForm.OpenMenuMessage != 0)
                    PostMessage(HWND_BROADCAST, MainForm.OpenMenuMessage, IntPtr.Zero, IntPtr.Zero);
                _mutex.Dispose();
                return 0;
            }

            // After the instance check, so a second start does not touch the running binder's log.
            Log.Init(dir);
            var settings = new Settings(ini);

            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            using (var form = new MainForm(InfoFeature.Version))
            {
                _form = form;
                // The handle exists before anything runs on other threads, so their calls into the
                // form are marshalled to this thread.
                _ = form.Handle;
                Log.Written += form.AddLog;
                _app = new BinderApp(form, settings, ini);
                _app.Start();
                // The form stays in the tray, so the message loop runs without a main form and
                // ends when the form closes ("Beenden") or on Shutdown.
                form.FormClosed += (_, _) => Application.ExitThread();
                Application.Run();
                Log.Written -= form.AddLog;
                StopApp();
            }
            _mutex?.Dispose();
            return 0;
        }

        /// <summary>Ends the binder; callable from any thread.</summary>
        public static void Shutdown()
        {
            var form = _form;
            if (form == null) return;
            if (form.InvokeRequired)
            {
                try { form.BeginInvoke(new Action(Shutdown)); }
                catch (InvalidOperationException) { /* window already gone */ }
                return;
            }
            StopApp();
            Application.Exit();
        }

        /// <summary>Starts a new binder the way this one was started and ends this one.</summary>
        public static void Restart()
        {
            // The new process must not find this one's instance handle.
            Interlocked.Exchange(ref _mutex, null)?.Dispose();
            try
            {
                var arguments = string.Join(" ", Array.ConvertAll(_args, a => "\"" + a + "\""));
                Process.Start(new ProcessStartInfo(Application.ExecutablePath, arguments)
                    { UseShellExecute = false, WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory });
                Log.Info("Binder wird neu gestartet");
            }
            catch (Exception ex)
            {
                Log.Error("Neustart", ex);
                return;
            }
            Shutdown();
        }

        /// <summary>Disposes the BinderApp once; runs on the UI thread.</summary>
        private static void StopApp()
        {
            var app = _app;
            _app = null;
            app?.Dispose();
        }
    }
}
