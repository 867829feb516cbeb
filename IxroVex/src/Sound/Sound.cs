using System;
using System.Runtime.InteropServices;

namespace IxroVex.Sound
{
    /// <summary>
    /// Plays wave files and system sounds through PlaySound of coredll.dll.
    /// </summary>
    public class Sound
    {
        internal const int SND_SYNC = 0x0000;
        internal const int SND_ASYNC = 0x0001;
        internal const int SND_MEMORY = 0x0004;
        internal const int SND_ALIAS = 0x00010000;
        internal const int SND_FILENAME = 0x00020000;

        [DllImport("coredll.dll", EntryPoint = "PlaySound", CharSet = CharSet.Unicode, SetLastError = true)]
        internal static extern bool PlaySound(string pszSound, IntPtr hmod, int fdwSound);

        [DllImport("coredll.dll", EntryPoint = "PlaySound", SetLastError = true)]
        internal static extern bool PlaySound(byte[] pszSound, IntPtr hmod, int fdwSound);

        public static void PlayWaveFile(string path)
        {
            PlaySound(path, IntPtr.Zero, SND_FILENAME | SND_ASYNC);
        }

        /// <summary>Plays a sound of the system's sound scheme by its name, such as "Critical Stop".</summary>
        public static void PlayWaveSystem(string name)
        {
            PlaySound(name, IntPtr.Zero, SND_ALIAS | SND_ASYNC);
        }
    }
}
