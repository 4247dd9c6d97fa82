using System;
using System.IO;
using System.Media;

namespace com.PrineRex.GarreLioUserInterface
{
    /// <summary>
    /// Spoken prompts. Each prompt is a wave file named after its type (Erase.wav) in a VoiceOver folder beside
    /// the program; a prompt without its file stays silent.
    /// </summary>
    public class VoiceOver
    {
        public enum VoiceOverTypes
        {
            Erase
        }

        public static void Play(VoiceOverTypes type, bool async)
        {
            string file = Path.Combine(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VoiceOver"), type.ToString() + ".wav");
            if (!File.Exists(file))
                return;
            try
            {
                SoundPlayer player = new SoundPlayer(file);
                if (async)
                    player.Play();
                else
                    player.PlaySync();
            }
            catch
            {
            }
        }
    }
}
