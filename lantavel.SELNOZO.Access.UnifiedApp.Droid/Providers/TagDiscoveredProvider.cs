using System;
using Android.Nfc;

namespace lantavel.SELNOZO.Access.UnifiedApp.Droid.Providers
{
    /// <summary>
    /// Triggers when tag is in reader
    /// </summary>
    public class TagDiscoveredProvider : Java.Lang.Object, NfcAdapter.IReaderCallback
    {
        /// <summary>
        /// The callback may be null, in which case discovered tags are ignored.
        /// </summary>
        private Action<Tag> _action;

        /// <summary>
        /// Creates a TagDiscoverProvider instance
        /// </summary>
        /// <param name="action">Method that is executed when Tag return</param>
        public TagDiscoveredProvider(Action<Tag> action)
        {
            _action = action;
        }

        /// <summary>
        /// Executes when OnDiscover Event fires on Android
        /// </summary>
        /// <param name="tag">Tag that was resolved on event</param>
        public void OnTagDiscovered(Tag tag)
        {
            // Android calls this on a reader thread, not the UI thread, so the action must marshal
            // any UI work itself.
            _action?.Invoke(tag);
        }
    }
}
