using System;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.selnozo.access.TransObjects;

namespace lantavel.SELNOZO.Access.UnifiedApp.Services
{
    /// <summary>
    /// Builds the stored credentials and turns the active one into the session's credential.
    /// A symmetric credential keeps its password encrypted (CryptoService.EncryptPassword) in Hash.
    /// </summary>
    internal static class CredentialService
    {
        internal static Credential CreateSymetricCredential(string name, string user, string password)
        {
            return new Credential
            {
                Name = name,
                User = user,
                Symmetric = true,
                Hash = CryptoService.EncryptPassword(password)
            };
        }

        /// <summary>
        /// A new configuration holds no stored credentials.
        /// </summary>
        internal static Credential[] GetDefaultCredentials()
        {
            return Array.Empty<Credential>();
        }

        /// <summary>
        /// The active credential of the configuration for the given terminal; without one, user
        /// and password are empty.
        /// </summary>
        internal static ClientSession.UserCredential GetUserCredential(int terminal)
        {
            Credential credential = Singleton<SettingsService>.Instance.Config.UserCredentials;
            if (credential == null)
            {
                return new ClientSession.UserCredential("", "", terminal);
            }

            string password = credential.Symmetric ? CryptoService.DecryptPassword(credential.Hash) : credential.Hash;
            return new ClientSession.UserCredential(credential.User ?? "", password ?? "", terminal);
        }
    }
}
