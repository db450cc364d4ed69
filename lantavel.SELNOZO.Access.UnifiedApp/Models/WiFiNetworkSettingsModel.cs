/*
 * Immutable model for a Wi-Fi prompt, built in one of two ways: with a network state and seconds
 * remaining, or with a password and encryption type. The translated texts are read on each access.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    using Extensions;
    public class WiFiNetworkSettingsModel
    {
        /// <summary>
        /// Upper-cases the enum member name; for example, a member named Ready gives READY.
        /// </summary>
        public string StateString => State.ToString().ToUpper();
        public WiFiNetworkState State { get; }
        public string NetworkName { get; }
        public int SecondsRemaining { get; }

        public string Password { get; }
        public eWIFIAuthType EncryptionType { get; }
       
        public string NetworkExistsText => TranslateExtension.Translate("NetworkExists");
        public string OverwriteText => TranslateExtension.Translate("Overwrite");
        public string ConfirmText => TranslateExtension.Translate("Yes");
        public string CancelText => TranslateExtension.Translate("No");
        public WiFiNetworkSettingsModel(string networkName, WiFiNetworkState state, int remainingSeconds)
        {
            this.State = state;
            this.SecondsRemaining = remainingSeconds;
            this.NetworkName = networkName;
        }

        /// <summary>
        /// Leaves State and SecondsRemaining at their defaults, just as the first constructor
        /// leaves Password null and EncryptionType at its default.
        /// </summary>
        public WiFiNetworkSettingsModel(string networkName, string password, eWIFIAuthType encryptionType)
        {
            this.EncryptionType = encryptionType;
            Password = password;
            this.NetworkName = networkName;
        }
    }
}
