/*
 * Provides two static helpers: Api sends HTTP GET requests with a fixed user agent against a base
 * URL that Settings can replace, and Audio plays a sound file, wav through SoundPlayer and any
 * other format through the winmm MCI string interface. Both helpers log their failures instead of
 * throwing them. A GET on an unreachable API therefore yields null, and a caller of Play cannot
 * tell whether the sound played.
 */
using System;
using System.IO;
using System.Media;
using System.Net;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading.Tasks;

namespace Melravel.Keybinder.App
{
    /// <summary>Web API access.</summary>
    internal static class Api
    {
        /// <summary>Set by Settings.Load from [Update] Url.</summary>
        public static string Base = "https://api.keybinder.example/";
        public const string UserAgent = "Mozilla/4.0 (compatible; Win32; WinHttp.WinHttpRequest.5)";

        static Api()
        {
            // OR-ing adds TLS 1.2 to the process-wide set of enabled protocols and keeps the
            // others enabled. The static constructor runs before Api is first used.
            ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls12;
        }

        /// <summary>URL-encodes a value.</summary>
        public static string Encode(string value) => Uri.EscapeDataString(value ?? "");

        /// <summary>GET request; logs and returns null when the API is unreachable.</summary>
        public static async Task<string> GetAsync(string url)
        {
            try
            {
                using (var web = new WebClient { Encoding = Encoding.UTF8 })
                {
                    web.Headers[HttpRequestHeader.UserAgent] = UserAgent;
                    // The response body is decoded as UTF-8 and returned as a string.
                    return await web.DownloadStringTaskAsync(url).ConfigureAwait(false);
                }
            }
            catch (WebException ex)
            {
                // Only WebException is caught, so other exceptions reach the caller. Only the part
                // of the URL before '?' goes into the log, which keeps query values out of it.
                Log.Info("API nicht erreichbar (" + url.Split('?')[0] + "): " + ex.Message);
                return null;
            }
        }
    }

    /// <summary>Plays wav files through SoundPlayer and other formats through MCI.</summary>
    internal static class Audio
    {
        [DllImport("winmm.dll", CharSet = CharSet.Unicode)]
        private static extern int mciSendString(string command, StringBuilder result, int length, IntPtr callback);

        public static void Play(string path)
        {
            if (string.IsNullOrWhiteSpace(path) || !File.Exists(path))
            {
                Log.Info("Sound nicht gefunden: " + path);
                return;
            }

            try
            {
                if (path.EndsWith(".wav", StringComparison.OrdinalIgnoreCase))
                {
                    new SoundPlayer(path).Play();
                }
                else
                {
                    // The counter is incremented before the modulo, so aliases run melravel1 …
                    // melravel7, melravel0 and then repeat. For example, call 9 gives 9 % 8 = 1,
                    // "melravel1". Up to eight non-wav sounds can overlap, and the ninth call
                    // reuses the first alias.
                    string alias = "melravel" + (++_mciCounter % 8);
                    // Closing first frees an alias still open from the previous round. The MCI
                    // return codes of all three commands are ignored.
                    mciSendString("close " + alias, null, 0, IntPtr.Zero);
                    mciSendString("open \"" + path + "\" type mpegvideo alias " + alias, null, 0, IntPtr.Zero);
                    mciSendString("play " + alias, null, 0, IntPtr.Zero);
                }
            }
            catch (Exception ex)
            {
                Log.Error("Sound abspielen", ex);
            }
        }

        private static int _mciCounter;
    }
}
