using System;
using System.IO;

namespace IxroVex.Sound
{
    /// <summary>
    /// Plays a square-wave tone, built as an 8-bit mono wave in memory and played to its end.
    /// </summary>
    public class Beeper
    {
        private const int SAMPLE_RATE = 8000;

        /// <param name="frequency">Hz</param>
        /// <param name="duration">milliseconds</param>
        /// <param name="volume">0 to 100</param>
        public static void PlayTone(int frequency, int duration, int volume)
        {
            int samples = SAMPLE_RATE * duration / 1000;
            int amplitude = 127 * volume / 100;
            MemoryStream wave = new MemoryStream();
            BinaryWriter w = new BinaryWriter(wave);
            w.Write(new char[] { 'R', 'I', 'F', 'F' });
            w.Write(36 + samples);
            w.Write(new char[] { 'W', 'A', 'V', 'E', 'f', 'm', 't', ' ' });
            w.Write(16);
            w.Write((short)1);          // PCM
            w.Write((short)1);          // mono
            w.Write(SAMPLE_RATE);
            w.Write(SAMPLE_RATE);       // bytes per second
            w.Write((short)1);          // block align
            w.Write((short)8);          // bits per sample
            w.Write(new char[] { 'd', 'a', 't', 'a' });
            w.Write(samples);
            for (int i = 0; i < samples; i++)
            {
                bool high = frequency > 0 && (i * 2L * frequency / SAMPLE_RATE) % 2 == 0;
                w.Write((byte)(128 + (high ? amplitude : -amplitude)));
            }
            w.Flush();
            Sound.PlaySound(wave.ToArray(), IntPtr.Zero, Sound.SND_MEMORY | Sound.SND_SYNC);
        }
    }
}
