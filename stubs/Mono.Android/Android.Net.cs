// Stand-in for Mono.Android's Android.Net and Android.Net.Wifi: a plain Wi-Fi with the networks the host puts in range.
using System;
using System.Collections.Generic;
using System.Linq;
using Android.OS;
using Android.Runtime;

namespace Android.Net
{
    public class Uri : Java.Lang.Object
    {
        private readonly string _text;

        private Uri(string text, string path) { _text = text; Path = path; }

        public string Path { get; }

        public static Uri Parse(string text) => new Uri(text, System.Uri.TryCreate(text, UriKind.Absolute, out var u) ? u.AbsolutePath : text);

        public static Uri FromFile(Java.IO.File file) => new Uri("file://" + file.AbsolutePath, file.AbsolutePath);

        /// <summary>A content: uri for a file shared through a provider (used by FileProvider).</summary>
        internal static Uri Content(string authority, Java.IO.File file) => new Uri("content://" + authority + "/" + file.Name, file.AbsolutePath);

        public override string ToString() => _text;
    }

    public enum TransportType { Cellular = 0, Wifi = 1, Bluetooth = 2, Ethernet = 3 }
    public enum ConnectivityType { Mobile = 0, Wifi = 1 }

    public class Network : Java.Lang.Object
    {
        internal Network(TransportType transport, string ssid) { Transport = transport; Ssid = ssid; }

        public TransportType Transport { get; }
        /// <summary>SSID of a Wi-Fi network (unquoted). Not an Android member.</summary>
        public string Ssid { get; }

        public override string ToString() => Transport + (Ssid != null ? " " + Ssid : "");
    }

    public class NetworkSpecifier : Java.Lang.Object { }

    public class NetworkRequest : Java.Lang.Object
    {
        internal readonly HashSet<TransportType> Transports = new HashSet<TransportType>();
        internal NetworkSpecifier Specifier;

        public class Builder : Java.Lang.Object
        {
            private readonly NetworkRequest _request = new NetworkRequest();
            public Builder AddTransportType(TransportType transportType) { _request.Transports.Add(transportType); return this; }
            public Builder SetNetworkSpecifier(NetworkSpecifier specifier) { _request.Specifier = specifier; return this; }
            public NetworkRequest Build() => _request;
        }
    }

    public class NetworkInfo : Java.Lang.Object
    {
        private readonly State _state;

        internal NetworkInfo(State state) { _state = state; }

        public State GetState() => _state;
        public bool IsConnected => _state == State.Connected;

        /// <summary>Java enum NetworkInfo.State.</summary>
        public sealed class State : Java.Lang.Object
        {
            private readonly string _name;
            private State(string name) { _name = name; }
            public static State Connecting { get; } = new State("CONNECTING");
            public static State Connected { get; } = new State("CONNECTED");
            public static State Suspended { get; } = new State("SUSPENDED");
            public static State Disconnecting { get; } = new State("DISCONNECTING");
            public static State Disconnected { get; } = new State("DISCONNECTED");
            public static State Unknown { get; } = new State("UNKNOWN");
            public override string ToString() => _name;
        }
    }

    public class ConnectivityManager : Java.Lang.Object
    {
        private readonly List<NetworkCallback> _callbacks = new List<NetworkCallback>();

        /// <summary>The network the device uses now (null: none).</summary>
        public Network ActiveNetwork { get; internal set; }

        public NetworkInfo GetNetworkInfo(Network network) => network == null ? null : new NetworkInfo(network == ActiveNetwork ? NetworkInfo.State.Connected : NetworkInfo.State.Disconnected);

        /// <summary>The state of the network of that type: connected while the active network has its transport.</summary>
        public NetworkInfo GetNetworkInfo(ConnectivityType networkType) => new NetworkInfo(ActiveNetwork?.Transport == (networkType == ConnectivityType.Wifi ? TransportType.Wifi : TransportType.Cellular) ? NetworkInfo.State.Connected : NetworkInfo.State.Disconnected);

        /// <summary>Asks for a network: a Wi-Fi specifier is joined when its SSID is in range and its passphrase fits.</summary>
        public void RequestNetwork(NetworkRequest request, NetworkCallback networkCallback)
        {
            _callbacks.Add(networkCallback);
            var handler = new Handler(Looper.MainLooper);
            var spec = request.Specifier as Wifi.WifiNetworkSpecifier;
            // Here a joined specifier network also becomes ActiveNetwork and is reported through
            // ActiveNetworkChanged. On Android, a network requested with a Wi-Fi specifier serves
            // only the requesting app and does not replace the device's default network.
            if (spec != null && AndroidHost.Wifi.TryJoin(spec.Ssid, spec.Passphrase, out var network))
            {
                SetActive(network);
                handler.Post(() => { if (_callbacks.Contains(networkCallback)) networkCallback.OnAvailable(network); });
            }
            else
            {
                handler.Post(() => { if (_callbacks.Contains(networkCallback)) networkCallback.OnUnavailable(); });
            }
        }

        public void UnregisterNetworkCallback(NetworkCallback networkCallback)
        {
            if (!_callbacks.Remove(networkCallback)) throw new ArgumentException("NetworkCallback was not registered");
        }

        /// <summary>The device's network changes (what its status bar shows). Not an Android member: the host hears it.</summary>
        public event Action<Network> ActiveNetworkChanged;

        internal void SetActive(Network network)
        {
            var old = ActiveNetwork;
            ActiveNetwork = network;
            if (old != network) ActiveNetworkChanged?.Invoke(network);
            if (old != null && old != network)
                foreach (var cb in _callbacks.ToArray()) new Handler(Looper.MainLooper).Post(() => cb.OnLost(old));
        }

        public class NetworkCallback : Java.Lang.Object
        {
            public virtual void OnAvailable(Network network) { }
            public virtual void OnUnavailable() { }
            public virtual void OnLosing(Network network, int maxMsToLive) { }
            public virtual void OnLost(Network network) { }
            public virtual void OnBlockedStatusChanged(Network network, bool blocked) { }
        }
    }
}

namespace Android.Net.Wifi
{
    public class ScanResult : Java.Lang.Object
    {
        internal ScanResult(string ssid) { Ssid = ssid; }

        /// <summary>The network name, unquoted.</summary>
        public string Ssid { get; }
    }

    public class WifiConfiguration : Java.Lang.Object
    {
        /// <summary>Quoted network name, as Android expects it.</summary>
        public string Ssid { get; set; }
        /// <summary>Quoted WPA passphrase.</summary>
        public string PreSharedKey { get; set; }
        /// <summary>The fixed four WEP key slots (Java array: it can't grow).</summary>
        public IList<string> WepKeys { get; } = new string[4];
        public int NetworkId { get; set; } = -1;
    }

    public class WifiNetworkSpecifier : NetworkSpecifier
    {
        internal string Ssid;
        internal string Passphrase;

        public class Builder : Java.Lang.Object
        {
            private readonly WifiNetworkSpecifier _spec = new WifiNetworkSpecifier();
            public Builder SetSsid(string ssid) { _spec.Ssid = ssid; return this; }
            public Builder SetWpa2Passphrase(string passphrase) { _spec.Passphrase = passphrase; return this; }
            public WifiNetworkSpecifier Build() => _spec;
        }
    }

    /// <summary>The device's Wi-Fi: networks in range (SSID → passphrase, null for open) and the saved configurations.</summary>
    public class WifiManager : Java.Lang.Object
    {
        private readonly List<WifiConfiguration> _configured = new List<WifiConfiguration>();
        private int _nextId;
        private int _enabledId = -1;

        /// <summary>Networks in range: SSID → passphrase (null: open). Not an Android member; the host fills it.</summary>
        public Dictionary<string, string> NetworksInRange { get; } = new Dictionary<string, string>();

        public bool IsWifiEnabled { get; private set; } = true;

        /// <summary>
        /// On Android 10 and later, Android ignores this for ordinary apps and returns false; this
        /// stub always applies the change and returns true.
        /// </summary>
        public bool SetWifiEnabled(bool enabled) { IsWifiEnabled = enabled; if (!enabled) Disconnect(); return true; }

        public IList<ScanResult> ScanResults => IsWifiEnabled ? NetworksInRange.Keys.Select(s => new ScanResult(s)).ToList() : new List<ScanResult>();

        public IList<WifiConfiguration> ConfiguredNetworks => _configured.ToList();

        /// <summary>
        /// On Android 10 and later, Android rejects this for ordinary apps and returns -1; this
        /// stub always stores the configuration and hands out increasing ids starting at 0.
        /// </summary>
        public int AddNetwork(WifiConfiguration config)
        {
            config.NetworkId = _nextId++;
            _configured.Add(config);
            return config.NetworkId;
        }

        public bool RemoveNetwork(int netId) => _configured.RemoveAll(c => c.NetworkId == netId) > 0;

        public bool SaveConfiguration() => true;

        public bool Disconnect()
        {
            var cm = AndroidHost.Connectivity;
            if (cm.ActiveNetwork?.Transport == TransportType.Wifi) cm.SetActive(null);
            return true;
        }

        /// <summary>
        /// On Android 10 and later, Android returns false here for ordinary apps; this stub enables
        /// any saved network id and can join it.
        /// </summary>
        public bool EnableNetwork(int netId, bool attemptConnect)
        {
            if (!_configured.Any(c => c.NetworkId == netId)) return false;
            _enabledId = netId;
            if (attemptConnect) Reconnect();
            return true;
        }

        public bool Reconnect()
        {
            var config = _configured.FirstOrDefault(c => c.NetworkId == _enabledId);
            if (config == null || !IsWifiEnabled) return false;
            string ssid = Unquote(config.Ssid);
            string key = config.PreSharedKey != null ? Unquote(config.PreSharedKey) : config.WepKeys.FirstOrDefault(k => k != null);
            if (TryJoin(ssid, key, out var network)) AndroidHost.Connectivity.SetActive(network);
            return true;
        }

        internal bool TryJoin(string ssid, string key, out Network network)
        {
            network = null;
            if (!IsWifiEnabled || ssid == null || !NetworksInRange.TryGetValue(ssid, out var expected)) return false;
            if ((expected ?? "") != (key ?? "")) return false;
            network = new Network(TransportType.Wifi, ssid);
            return true;
        }

        private static string Unquote(string s) => s != null && s.Length >= 2 && s[0] == '"' && s[s.Length - 1] == '"' ? s.Substring(1, s.Length - 2) : s;
    }
}
