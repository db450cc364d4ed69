// Stand-in for Plugin.SimpleAudioPlayer: loads a sound and "plays" it without a sound device; each play is written
// to the console's error stream.
using System;
using System.IO;

namespace Plugin.SimpleAudioPlayer
{
    public interface ISimpleAudioPlayer : IDisposable
    {
        bool Load(Stream audioStream);
        void Play();
        void Stop();
    }

    public static class CrossSimpleAudioPlayer
    {
        public static ISimpleAudioPlayer CreateSimpleAudioPlayer() => new SimpleAudioPlayerImplementation();
    }

    public class SimpleAudioPlayerImplementation : ISimpleAudioPlayer
    {
        private byte[] _sound;

        public bool Load(Stream audioStream)
        {
            if (audioStream == null) return false;
            using (var ms = new MemoryStream())
            {
                audioStream.CopyTo(ms);
                _sound = ms.ToArray();
            }
            return true;
        }

        public void Play()
        {
            if (_sound == null) return;
            Console.Error.WriteLine($"I/SimpleAudioPlayer: play {_sound.Length} bytes");
        }

        public void Stop() { }

        public void Dispose() { _sound = null; }
    }
}
