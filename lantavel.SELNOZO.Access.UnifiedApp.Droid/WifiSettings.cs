/*
 * Connects the device to a given Wi-Fi network and reports progress through OnStateChanged,
 * sending the network name, a state and the seconds left. On API 29 and later, a
 * WifiNetworkSpecifier request is made, and the NetworkCallback delegates update _state and raise
 * events. On older versions a WifiConfiguration is written through WifiManager, with a dialog
 * first if the network is already saved; Connect then starts a BackgroundWorker that polls the
 * Wi-Fi state once a second. All paths share _settings and _state, so SetAndConnectWifi must run
 * before any callback, dialog or poll reads _settings.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Threading;
using AndroidX.AppCompat.App;
using Android.Content;
using Android.Net;
using Xamarin.Forms;
using Android.Net.Wifi;
using Android.OS;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using Xamarin.Essentials;
using AlertDialog = AndroidX.AppCompat.App.AlertDialog;
using NetworkInfo = Android.Net.NetworkInfo;

[assembly: Xamarin.Forms.Dependency(typeof(lantavel.SELNOZO.Access.UnifiedApp.Droid.WifiSettings))]
namespace lantavel.SELNOZO.Access.UnifiedApp.Droid
{
    public class WifiSettings : IWifiSettings
    {
        /// <summary>
        /// DoWork raises this on the worker's background thread, so subscribers cannot assume they
        /// are on the UI thread.
        /// </summary>
        public event EventHandler<WiFiNetworkSettingsModel> OnStateChanged;

        /// <summary>
        /// Poll count for DoWork, at one poll per second, giving about 10 seconds. Its events carry
        /// the seconds left, _timeout - i, down to 0; the network callbacks carry _timeout - 1 (0 once
        /// the request is unavailable).
        /// </summary>
        private int _timeout = 10;
        /// <summary>
        /// Set by SetAndConnectWifi; every event reads NetworkName from it.
        /// </summary>
        private WiFiNetworkSettingsModel _settings;
        /// <summary>
        /// Written by SetAndConnectWifi, the network callbacks and SetNetworkStatus, and copied
        /// into every event.
        /// </summary>
        private WiFiNetworkState _state = WiFiNetworkState.Unknown;
        private BackgroundWorker _backgroundWorker;
        private ConnectivityManager _connectivityManager;

        /// <summary>
        /// Once a request has been made, the next API 29+ call unregisters the one shared _callback
        /// before it is registered again.
        /// </summary>
        private bool _requested;

        /// <summary>
        /// Reads the SDK level again on each access.
        /// </summary>
        private BuildVersionCodes _version { get => Build.VERSION.SdkInt; }

        public WifiSettings()
        {
            _connectivityManager = _connectivityManager ?? (ConnectivityManager)Android.App.Application.Context.GetSystemService(Context.ConnectivityService);
            _backgroundWorker = new BackgroundWorker();
            _backgroundWorker.WorkerSupportsCancellation = true;
            _backgroundWorker.DoWork += DoWork;

            // Each delegate sets _state before reporting, so the event carries the state that
            // triggered it. When NetworkBlocked arrives with blocked false, _state stays as it was
            // but is still reported.
            _callback = new NetworkCallback()
            {
                NetworkAvailable = (network) =>
                {
                    _state = WiFiNetworkState.Connected;
                    Callback();
                },
                NetworkUnavailable = () =>
                {
                    _state = WiFiNetworkState.Unknown;
                    // The request has ended without a network, so no time is left to wait.
                    OnStateChanged?.Invoke(this, new WiFiNetworkSettingsModel(_settings.NetworkName, _state, 0));
                },
                NetworkBlocked = (nw, blocked) =>
                {
                    if (blocked)
                    {
                        _state = WiFiNetworkState.Suspended;
                    }
                    Callback();
                },
                NetworkLosing = (nw) =>
                {
                    _state = WiFiNetworkState.Disconnecting;
                    Callback();
                },
                NetworkLost = (nw) =>
                {
                    _state = WiFiNetworkState.Disconnected;
                    Callback();
                },
            };
        }

        /// <summary>
        /// Shared reporter for the available, blocked, losing and lost callbacks.
        /// </summary>
        private void Callback()
        {
            OnStateChanged?.Invoke(this, new WiFiNetworkSettingsModel(_settings.NetworkName, _state, _timeout - 1));
        }

        public void SetAndConnectWifi(WiFiNetworkSettingsModel settings)
        {
            // Set before either path so events raised early on report Connecting.
            _state = WiFiNetworkState.Connecting;
            var wifiManager = (WifiManager)Android.App.Application.Context.GetSystemService(Context.WifiService);
            _settings = settings;
            // API 29 (Q) and later request the network through a specifier; older versions edit
            // the saved configurations in WifiManager.
            if (Build.VERSION.SdkInt >= BuildVersionCodes.Q)
            {
                if (_requested)
                {
                    _connectivityManager.UnregisterNetworkCallback(_callback);
                }

                var specifierBuilder = new WifiNetworkSpecifier.Builder()
                    .SetSsid(_settings.NetworkName);
                // Open networks get no passphrase; on this path every other encryption type is
                // passed as a WPA2 passphrase.
                if (_settings.EncryptionType != eWIFIAuthType.nonEncrypted)
                {
                    specifierBuilder.SetWpa2Passphrase(_settings.Password);
                }
                var specifier = specifierBuilder.Build();
                var request = new NetworkRequest.Builder()
                    .AddTransportType(TransportType.Wifi)
                    .SetNetworkSpecifier(specifier)
                    .Build();
                
                // Results arrive through the overrides of _callback.
                _connectivityManager.RequestNetwork(request, _callback);
                _requested = true;
            }
            else
            {
                var contains = false;

                WifiConfiguration config = new WifiConfiguration();
                // WifiConfiguration stores the SSID and PSK with their double quotes, so a network
                // named Home is stored as "Home" with the quotes.
                config.Ssid = "\"" + _settings.NetworkName + "\"";

                if (_settings.EncryptionType != eWIFIAuthType.nonEncrypted)
                {
                    // psk goes into PreSharedKey; any other encrypted type goes unquoted into the
                    // first WEP key slot.
                    if (_settings.EncryptionType == eWIFIAuthType.psk)
                    {
                        config.PreSharedKey = "\"" + _settings.Password + "\"";
                    }
                    else
                    {
                        config.WepKeys[0] = _settings.Password;
                    }
                }

                // Turns the radio on, if it is off, before the scan results and configured
                // networks below are read.
                if (!wifiManager.IsWifiEnabled)
                {
                    wifiManager.SetWifiEnabled(true);
                }

                // True only when the latest scan results contain the plain name and a saved
                // configuration has the quoted SSID; the user must then confirm before it is
                // replaced.
                contains = wifiManager.ScanResults.Any(n => n.Ssid == _settings.NetworkName) && wifiManager.ConfiguredNetworks.Any(n => n.Ssid == config.Ssid);

                if (contains)
                {
                    AskForConfirmation(wifiManager, config);
                }
                else
                {
                    wifiManager.AddNetwork(config);
                    Connect(wifiManager, config);
                }
            }
        }

        /// <summary>
        /// Polls at most _timeout times and stops early on Connected or cancellation. The state is
        /// read before the one-second sleep, so each event reports the state from a second earlier.
        /// Example with _timeout 10: if Connected is read on the third poll, events carry 9, 8 and
        /// 7, and then the loop ends.
        /// </summary>
        private void DoWork(object sender, DoWorkEventArgs e)
        {
            BackgroundWorker worker = sender as BackgroundWorker;
            for (int i = 1; i <= _timeout; i++)
            {
                // Cancellation is checked once per poll, so a cancel is seen within about a
                // second.
                if (worker.CancellationPending == true)
                {
                    e.Cancel = true;
                    break;
                }
                else
                {
                    SetNetworkStatus();
                    Thread.Sleep(1000);
                    OnStateChanged?.Invoke(this, new WiFiNetworkSettingsModel(_settings.NetworkName, _state, _timeout - i));
                    if (_state == WiFiNetworkState.Connected)
                    {
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Confirm replaces the saved entry for the same SSID with config and then connects. Cancel
        /// reports the current state with 0 seconds left, which ends the wait.
        /// </summary>
        public void AskForConfirmation(WifiManager wifiManager, WifiConfiguration config)
        {

            var dialog = new AlertDialog.Builder(Platform.CurrentActivity);

            dialog.SetPositiveButton(_settings.ConfirmText, (sender, args) =>
            {
                // Order of steps: disconnect, remove the old entry, save, add the new entry, save
                // again; Connect then finds the new entry by its quoted SSID.
                var oldConfig = wifiManager.ConfiguredNetworks.Where(n => n.Ssid == config.Ssid).FirstOrDefault();
                wifiManager.Disconnect();
                wifiManager.RemoveNetwork(oldConfig.NetworkId);
                wifiManager.SaveConfiguration();
                wifiManager.AddNetwork(config);
                wifiManager.SaveConfiguration();
                Connect(wifiManager, config);
            })
            .SetNegativeButton(_settings.CancelText, (sender, args) =>
            {
                OnStateChanged?.Invoke(this, new WiFiNetworkSettingsModel(_settings.NetworkName, _state, 0));
            })
            .SetMessage(_settings.NetworkExistsText)
            .SetTitle(_settings.OverwriteText);

            // The dialog is shown on the main thread because Android dialogs must be shown from
            // the UI thread.
            Device.BeginInvokeOnMainThread(() =>
            {
                dialog.Show();
            });
        }

        /// <summary>
        /// The loop keeps the last configured network whose quoted SSID matches. If one is found,
        /// it is enabled with disableOthers set to true, which disables the other saved networks,
        /// and a reconnect follows. Polling starts whether or not a match was found.
        /// </summary>
        private void Connect(WifiManager wifiManager, WifiConfiguration config)
        {
            WifiConfiguration existingConfiguration = null;
            foreach (var wifi in wifiManager.ConfiguredNetworks)
            {
                if (wifi.Ssid == config.Ssid)
                {
                    existingConfiguration = wifi;
                }
            }
            if (existingConfiguration != null)
            {
                wifiManager.Disconnect();
                wifiManager.EnableNetwork(existingConfiguration.NetworkId, true);
                wifiManager.Reconnect();
            }

            _backgroundWorker.RunWorkerAsync();
        }

        private void SetNetworkStatus()
        {
            NetworkInfo networkInfo = null;
            if (_connectivityManager != null)
            {
                // Reads the Wi-Fi network's state. No network info
                // counts as Disconnected.
                networkInfo = _connectivityManager.GetNetworkInfo(ConnectivityType.Wifi);
            }

            if (networkInfo != null)
            {
                _state = TranslateStatus(networkInfo.GetState());
            }
            else
            {
                _state = WiFiNetworkState.Disconnected;
            }
        }

        /// <summary>
        /// The five named NetworkInfo states map one to one; any other state returns Unknown.
        /// </summary>
        private WiFiNetworkState TranslateStatus(Android.Net.NetworkInfo.State status)
        {
            if (status == NetworkInfo.State.Connected) return WiFiNetworkState.Connected;
            if (status == NetworkInfo.State.Connecting) return WiFiNetworkState.Connecting;
            if (status == NetworkInfo.State.Disconnected) return WiFiNetworkState.Disconnected;
            if (status == NetworkInfo.State.Disconnecting) return WiFiNetworkState.Disconnecting;
            if (status == NetworkInfo.State.Suspended) return WiFiNetworkState.Suspended;

            return WiFiNetworkState.Unknown;
        }

        /// <summary>
        /// Forwards each ConnectivityManager callback to an optional delegate after the base call;
        /// a delegate that is not set is skipped.
        /// </summary>
        class NetworkCallback : ConnectivityManager.NetworkCallback
        {
            public Action<Network> NetworkAvailable { get; set; }
            public Action NetworkUnavailable { get; set; }
            public Action<Network> NetworkLosing { get; set; }
            public Action<Network> NetworkLost { get; set; }
            public Action<Network, bool> NetworkBlocked { get; set; }

            public override void OnAvailable(Network network)
            {
                base.OnAvailable(network);
                NetworkAvailable?.Invoke(network);
            }

            public override void OnUnavailable()
            {
                base.OnUnavailable();
                NetworkUnavailable?.Invoke();
            }

            public override void OnLosing(Network network, int maxMsToLive)
            {
                base.OnLosing(network, maxMsToLive);
                NetworkLosing?.Invoke(network);
            }

            public override void OnLost(Network network)
            {
                base.OnLost(network);
                NetworkLost?.Invoke(network);
            }

            public override void OnBlockedStatusChanged(Network network, bool blocked)
            {
                base.OnBlockedStatusChanged(network, blocked);
                NetworkBlocked?.Invoke(network, blocked);
            }
        }

        /// <summary>
        /// A single instance is created in the constructor and reused for every request.
        /// </summary>
        private NetworkCallback _callback;
    }
}
