using System;
using System.Security.Cryptography;
using System.Text;
using lantavel.selnozo.access.TransObjects;

namespace lantavel.SELNOZO.Access.UnifiedApp.Services
{
    /// <summary>
    /// Encryption helpers of the app. Symmetric encryption is AES-CBC as Crypt2018 does it, with a
    /// random IV written in front of the cipher text; stored passwords use the library's built-in
    /// key (Util.eP/dP). The app key below is a placeholder to be replaced by the real key material.
    /// </summary>
    internal static class CryptoService
    {
        private const string APP_KEY_PASSPHRASE = "REPLACE_WITH_APP_KEY_PASSPHRASE";

        /// <summary>
        /// AES-256 key of the app (SHA-256 of the app passphrase). Config barcodes carry their
        /// password encrypted with it, and it protects the exported configuration.
        /// </summary>
        internal static byte[] Sha25 { get; } = SHA256.HashData(Encoding.UTF8.GetBytes(APP_KEY_PASSPHRASE));

        /// <summary>
        /// Reads a string serialized by the library (length-prefixed byte buffer).
        /// </summary>
        internal static string DeserializeString(byte[] serializedString)
        {
            return ClientSession.DeSerializeString(serializedString);
        }

        /// <summary>
        /// Encrypts a string with the library's built-in key; Util.dP reverses it.
        /// </summary>
        internal static string eP(string plain)
        {
            return Util.eP(plain);
        }

        /// <summary>
        /// The form a password is stored in by a symmetric Credential.
        /// </summary>
        internal static string EncryptPassword(string password)
        {
            return Util.eP(password ?? "");
        }

        internal static string DecryptPassword(string hash)
        {
            return Util.dP(hash ?? "");
        }

        internal static byte[] EncryptBytes(byte[] data)
        {
            return Crypt2018.EncryptPlain(data, Sha25);
        }

        internal static byte[] DecryptBytes(byte[] data)
        {
            return Crypt2018.DecryptPlain(data, Sha25);
        }

        /// <summary>
        /// Decrypts a personal data field (Base64 of IV and cipher text) that was encrypted for one
        /// request with the nonce sent along with it: the key is SHA-256 over the app key and the
        /// nonce. Empty input gives "".
        /// </summary>
        internal static string DecryptPersonalData(string encrypted, int encNonce)
        {
            if (string.IsNullOrEmpty(encrypted))
            {
                return "";
            }

            byte[] keyMaterial = new byte[Sha25.Length + 4];
            Array.Copy(Sha25, keyMaterial, Sha25.Length);
            Array.Copy(BitConverter.GetBytes(encNonce), 0, keyMaterial, Sha25.Length, 4);

            byte[] plain = Crypt2018.DecryptPlain(Convert.FromBase64String(encrypted), SHA256.HashData(keyMaterial));
            return Encoding.UTF8.GetString(plain);
        }

        /// <summary>
        /// Decrypts data encrypted with the two-factor key scanned into the session. Without a
        /// matching key, or with no data, the result is "".
        /// </summary>
        internal static string DecryptWith2FK(byte[] encrypted)
        {
            ClientSession session = SessionService.Instance.Session;
            if (encrypted == null || encrypted.Length == 0 || session == null || !session.DecryptionKeyPresent)
            {
                return "";
            }

            byte[] twoFactorKey = session.DecryptionKey.Get2FKey(Sha25);
            return Encoding.UTF8.GetString(Crypt2018.DecryptPlain(encrypted, twoFactorKey));
        }
    }
}
