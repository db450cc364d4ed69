using System;
using lantavel.SELNOZO.Access.UnifiedApp.Models;

namespace lantavel.SELNOZO.Access.UnifiedApp.Abstractions
{
    /// <summary>
    /// Joins a Wi-Fi network; the connection state is reported through OnStateChanged.
    /// </summary>
    public interface IWifiSettings
    {
        event EventHandler<WiFiNetworkSettingsModel> OnStateChanged;
        void SetAndConnectWifi(WiFiNetworkSettingsModel settings);
    }
}
