using System;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using System.Xml.Serialization;
using System.Security;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    /// <summary>
    /// Credential Template for CredentialService
    /// </summary>
    [Serializable]
    public class Credential
    {
        /// <summary>
        /// Toggle Symetric-/Asymetric Encryption
        /// </summary>
        [XmlElement]
        public bool Symmetric;
        /// <summary>
        /// Identifier/Filename
        /// </summary>
        [XmlElement]
        public string Name;
        /// <summary>
        /// Username
        /// </summary>
        [XmlElement]
        public string User;
        /// <summary>
        /// Password on Save (xxx..xxx)
        /// </summary>
        [XmlElement]
        public string Hash;

        /// <summary>
        /// Default name used when no specific credential name has been set.
        /// </summary>
        public Credential()
        {
            this.Name = "EmptyUserCredential";
        }

        /// <summary>
        /// Stores only the output of CryptoService.EncryptPassword; the plain password is not kept
        /// in this object.
        /// </summary>
        internal void UpdatePassword(string pw)
        {
            this.Hash = CryptoService.EncryptPassword(pw);
        }
    }
}
