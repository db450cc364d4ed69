// Stand-in for Plugin.SimpleAudioPlayer: loads a sound (WAV: its length is read from the header) and "plays" it
// for that long without a sound device; each play is written to the console's error stream.
using System;
using System.Diagnostics;
using System.IO;

namespace Plugin.SimpleAudioPlayer
{
    public interface ISimpleAudioPlayer : IDisposable
    {
        double Duration { get; }
        bool IsPlaying { get; }
        bool Load(Stream audioStream);
        void Play();
        void Stop();
    }

    public static class CrossSimpleAudioPlayer
    {
        private static readonly Lazy<ISimpleAudioPlayer> s_current = new Lazy<ISimpleAudioPlayer>(CreateSimpleAudioPlayer);

        public static ISimpleAudioPlayer Current => s_current.Value;

        public static ISimpleAudioPlayer CreateSimpleAudioPlayer() => new SimpleAudioPlayerImplementation();
    }

    public class SimpleAudioPlayerImplementation : ISimpleAudioPlayer
    {
        private byte[] _sound;
        private readonly Stopwatch _clock = new Stopwatch();

        /// <summary>Length of the loaded sound in seconds (0 when unknown).</summary>
        public double Duration { get; private set; }

        public bool IsPlaying => _clock.IsRunning && _clock.Elapsed.TotalSeconds < Duration;

        /// <summary>How many times a sound was started. Not a plugin member.</summary>
        public int PlayCount { get; private set; }

        public bool Load(Stream audioStream)
        {
            if (audioStream == null) return false;
            using (var ms = new MemoryStream())
            {
                audioStream.CopyTo(ms);
                _sound = ms.ToArray();
            }
            Duration = WavSeconds(_sound);
            _clock.Reset();
            return true;
        }

        public void Play()
        {
            if (_sound == null) return;
            PlayCount++;
            _clock.Restart();
            Console.Error.WriteLine($"I/SimpleAudioPlayer: play {_sound.Length} bytes ({Duration:0.###} s)");
        }

        public void Stop() => _clock.Reset();

        public void Dispose() { _sound = null; _clock.Reset(); }

        private static double WavSeconds(byte[] data)
        {
            if (data.Length < 44 || data[0] != 'R' || data[1] != 'I' || data[2] != 'F' || data[3] != 'F') return 0;
            int byteRate = BitConverter.ToInt32(data, 28);
            return byteRate > 0 ? (data.Length - 44) / (double)byteRate : 0;
        }
    }
}
