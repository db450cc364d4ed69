/*
 * Each public method passes Play either the sound sent with a result or null, together with the
 * name of its own fallback file. Play runs on the thread pool and returns that task. All calls
 * share one player, and a lock keeps Stop, Load and Play of one call together.
 */
using System.IO;
using System.Reflection;
using System.Threading.Tasks;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using Plugin.SimpleAudioPlayer;

namespace lantavel.SELNOZO.Access.UnifiedApp.Providers
{
    /// <summary>
    /// Plays the feedback sounds: a sound sent with the scan result when there is one, else the
    /// app's own sound (embedded under Resources/Sounds). Nothing plays while the acoustic response
    /// is switched off.
    /// </summary>
    public class SoundProvider
    {
        /// <summary>
        /// The full resource name is the prefix plus the file name, for example the prefix followed
        /// by "ok.wav".
        /// </summary>
        private const string SOUND_RESOURCE_PREFIX = "lantavel.SELNOZO.Access.UnifiedApp.Resources.Sounds.";
        private const string BEEP = "beep.wav";
        private const string OK = "ok.wav";
        private const string NOK = "nok.wav";
        private const string DSC = "dsc.wav";

        /// <summary>
        /// There is one player per provider, so a new sound replaces the previous one instead of
        /// mixing with it.
        /// </summary>
        private readonly ISimpleAudioPlayer _player = CrossSimpleAudioPlayer.CreateSimpleAudioPlayer();

        public Task PlayBeep() => Play(null, BEEP);

        public Task PlayOK(byte[] sound) => Play(sound, OK);

        public Task PlayNOK() => Play(null, NOK);

        public Task PlayDSC() => Play(null, DSC);

        public Task PlayDSC(byte[] sound) => Play(sound, DSC);

        private Task Play(byte[] sound, string defaultSound)
        {
            return Task.Run(() =>
            {
                // The setting is read on each call, so switching it takes effect from the next
                // sound on.
                if (!Singleton<SettingsService>.Instance.AcousticResponse)
                {
                    return;
                }

                // A null or zero-length array falls back to the embedded file, so PlayOK(null)
                // plays ok.wav.
                Stream stream = sound != null && sound.Length > 0
                    ? new MemoryStream(sound)
                    : typeof(SoundProvider).GetTypeInfo().Assembly.GetManifestResourceStream(SOUND_RESOURCE_PREFIX + defaultSound);
                // A resource name that is not embedded gives a null stream, and then nothing
                // plays.
                if (stream == null)
                {
                    return;
                }

                lock (_player)
                {
                    // Stop comes first, so a sound that is still playing is cut off and the newest
                    // one wins.
                    _player.Stop();
                    _player.Load(stream);
                    _player.Play();
                }
            });
        }
    }
}
