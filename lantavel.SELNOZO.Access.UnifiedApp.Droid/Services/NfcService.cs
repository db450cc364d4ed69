/*
 * Listens for NFC tags in Android reader mode and reports them to shared code through assignable
 * callbacks. The constructor captures the default adapter, MainActivity.Instance and a
 * TagDiscoveredProvider that forwards each discovered tag to TagReceived. StartListening enables
 * reader mode on that captured activity, and StopListening disables it. Each tag is turned into an
 * INfcTagInfo and passed to MessageReceived, while null tags and exceptions go to ErrorReceived as
 * EvacScannerException values.
 */
using System;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Droid.Providers;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using static Android.Nfc.NfcAdapter;
using Android.Content.PM;
using Android.Nfc;
using Android.OS;
using Android.Util;
using Application = Android.App.Application;
using Nfc = Android.Nfc;
using Tag = Android.Nfc.Tag;

[assembly: Xamarin.Forms.Dependency(typeof(lantavel.SELNOZO.Access.UnifiedApp.Droid.Services.NfcService))]
namespace lantavel.SELNOZO.Access.UnifiedApp.Droid.Services
{
    public class NfcService : INfcService
    {
        /// <summary>
        /// Null on devices without NFC hardware, which makes IsAvailable and IsEnabled false.
        /// </summary>
        private readonly Nfc.NfcAdapter _nfcAdapter;
        private Android.App.Activity CurrentActivity { get; }
        private IReaderCallback _readerCallback;
        private bool _isListening = false;
        private Tag _currentTag;
        /// <summary>
        /// True only when the NFC permission is granted to this app and an adapter exists.
        /// </summary>
        public bool IsAvailable 
        { 
            get 
            {
                if (Application.Context.CheckCallingOrSelfPermission(Android.Manifest.Permission.Nfc) != Permission.Granted)
                {
                    return false;
                }

                return _nfcAdapter != null;
            }
        }

        public bool IsEnabled
        {
            get
            {
                if (_nfcAdapter == null)
                {
                    return false;
                }
                // Checks the adapter first so that IsEnabled is never read on a null adapter.
                return IsAvailable && _nfcAdapter.IsEnabled;
            }
        }

        /// <summary>
        /// Any exception here is only logged. This can leave the adapter, activity or callback
        /// null, and the getters and methods below must cope with that.
        /// </summary>
        public NfcService()
        {
            try
            {
                _nfcAdapter = NfcAdapter.GetDefaultAdapter(Application.Context);
                // Reader mode is later enabled and disabled on this activity, even if a different
                // activity is in front by then.
                CurrentActivity = MainActivity.Instance;
                _readerCallback = new TagDiscoveredProvider(TagReceived);
            }
            catch (Exception exc)
            {
                Log.Error(Constants.APP_TAG, $"{nameof(NfcService)}() - Error {exc.Message}");
            }
        }

        public Action<INfcTagInfo> MessageReceived { get; set; }
        public Action IosReadingSessionCancelled { get; set; }
        public Action<bool> TagListeningStatusChanged { get; set; }
        public Action<EvacScannerException> ErrorReceived { get; set; }

        public void StartListening()
        {
            try
            {
                // When NFC is off, the method returns without raising TagListeningStatusChanged,
                // so listeners keep their last state.
                if (!IsEnabled)
                {
                    return;
                }
                var options = new Bundle();
                // "presence" is the reader-mode extra for the presence-check delay, here 100
                // milliseconds.
                options.PutInt("presence", 100);
                // Polls every tag technology, and NoPlatformSounds suppresses the system beep when
                // a tag is found.
                Nfc.NfcReaderFlags flags = Nfc.NfcReaderFlags.NfcA | Nfc.NfcReaderFlags.NfcB | Nfc.NfcReaderFlags.NfcF | Nfc.NfcReaderFlags.NfcV | Nfc.NfcReaderFlags.NfcBarcode | Nfc.NfcReaderFlags.NoPlatformSounds;
                _nfcAdapter.EnableReaderMode(CurrentActivity, _readerCallback, flags, options);
                _isListening = true;
                // This is raised only after EnableReaderMode has succeeded. A failure lands in the
                // catch, which clears the flag without raising the event.
                TagListeningStatusChanged?.Invoke(_isListening);
            }
            catch (Exception exc)
            {
                _isListening = false;
                Log.Error(Constants.APP_TAG, $"NfcService.StartListening - Error {exc.StackTrace}");
            }
        }

        private void TagReceived(Tag tag)
        {
            try
            {
                // Tags that arrive after NFC has been switched off are dropped silently.
                if (!IsEnabled)
                {
                    return;
                }

                if (tag == null)
                {
                    ErrorReceived?.Invoke(
                        new EvacScannerException(
                            engineType: ScanEngineType.NFC,
                            errorCode: ScannerErrorCode.NfcTagInvalid));
                    return;
                }

                // Kept as the last tag seen. It is overwritten by every later tag.
                _currentTag = tag;

                // Read tag payload but for now we use tag id as pseudo payload so it is saved within qr code
                var tagInfo = GetTagBasicInfo(_currentTag);
                MessageReceived?.Invoke(tagInfo);
            }
            catch (Exception exc)
            {
                ErrorReceived?.Invoke(
                    new EvacScannerException(
                        engineType: ScanEngineType.NFC,
                        errorCode: ScannerErrorCode.NfcException,
                        innerexception: exc));
                Log.Error(Constants.APP_TAG, $"NfcService.TagReceived - Error {exc.Message}");
            }
        }

        public void StopListening()
        {
            try
            {
                if (_nfcAdapter != null)
                {
                    // Skipped when there is no adapter, but the stopped status below is still
                    // reported.
                    _nfcAdapter.DisableReaderMode(CurrentActivity);
                }

                _isListening = false;
                TagListeningStatusChanged?.Invoke(_isListening);
            }
            catch (Exception exc)
            {
                _isListening = false;
                Log.Error(Constants.APP_TAG, $"NfcService.StopListening - Error {exc.Message}");
            }
        }

        /// <summary>
        /// Returns the tag ID flagged true only for tags that expose NDEF. A null tag or a non-NDEF
        /// tag yields an empty byte array flagged false. For example, a plain MIFARE tag without
        /// NDEF reports no ID at all. Errors are logged and rethrown to TagReceived.
        /// </summary>
        private INfcTagInfo GetTagBasicInfo(Tag tag, NdefMessage ndefMessage = null)
        {
            var tagInfo = new NfcTagInfo(new byte[] { }, false);
            try
            {
                if (tag == null)
                {
                    return tagInfo;
                }

                Nfc.Tech.Ndef ndefTag = Nfc.Tech.Ndef.Get(tag);
                if (ndefTag == null)
                {
                    return tagInfo;
                }
                return new NfcTagInfo(tag.GetId(), ndefTag != null);
            }
            catch (Exception exc)
            {
                Log.Error(Constants.APP_TAG, $"NfcService.GetTagInfo - Error: {exc.Message}");
                throw;
            }
        }
    }
}
