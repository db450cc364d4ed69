using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;

namespace lantavel.selnozo.access.TransObjects.HealthCheck
{
    /// <summary>
    /// Content of one parsed health pass, and of an earlier pass of the same person merged in as
    /// its additional proof (Additional* members).
    /// </summary>
    public class GreenPassData
    {
        public eGreenPassIssuer Issuer { get; set; }
        public eGreenPassTypeOfProof TypeOfProof { get; set; }
        public eVaccineIdentifier VaccineType { get; set; }
        public string TypeOfProofText { get; set; }
        public string VaccineNameText { get; set; }
        public DateTime TestDateUTC { get; set; }
        public DateTime ExpirationDateUTC { get; set; }
        public DateTime DateOfBirth { get; set; }
        public string FirstName { get; set; }
        public string LastName { get; set; }
        public byte[] Image { get; set; }

        public string PublicKeyID { get; set; }
        public string Signature { get; set; }
        public string PayloadForSignatureChecks { get; set; }
        public string SignatureAlgorithmName { get; set; }
        public string Country { get; set; }
        public string PrimaryIdentifier { get; set; }
        public string SecondaryIdentifier { get; set; }
        public string BarcodeMD5 { get; set; }

        public bool SupportsSignatureValidation { get; set; }
        public bool SignedProof { get; set; }
        public bool SupportsAPICall { get; set; }
        public bool Negative { get; set; }
        public bool Recoverd { get; set; }
        public byte NoOfVaccinations { get; set; }
        public byte TotalNoOfVaccinations { get; set; }

        /// <summary>
        /// Set by CheckGreenPass: the allowed age of the proof in minutes.
        /// </summary>
        public int CurrentlyAllowedTestAge_min { get; set; }
        public GreenPassDetails Details { get; set; }

        public eGreenPassIssuer AdditionalIssuer { get; set; }
        public eGreenPassTypeOfProof AdditionalTypeOfProof { get; set; }
        public string AdditionalBarcodeMD5 { get; set; }
        public string AdditionalPrimaryIdentifier { get; set; }
        public string AdditionalSecondaryIdentifier { get; set; }
        public bool AdditionalSupportsSignatureValidation { get; set; }
        public bool AdditionalSignedProof { get; set; }
        public DateTime AdditionalTestDateUTC { get; set; }
        public eVaccineIdentifier AdditionalVaccineType { get; set; }
        public byte AdditionalNoOfVaccinations { get; set; }
        public byte AdditionalTotalNoOfVaccinations { get; set; }
        public bool AdditionalNegative { get; set; }
        public bool AdditionalRecoverd { get; set; }

        /// <summary>
        /// Names and date of birth are all present, so passes can be matched to one person.
        /// </summary>
        public bool ContainsFullPersonalData
        {
            get { return !string.IsNullOrEmpty(FirstName) && !string.IsNullOrEmpty(LastName) && DateOfBirth != default(DateTime); }
        }

        /// <summary>
        /// Proof time plus the allowed age the client worked out in CheckGreenPass.
        /// </summary>
        public DateTime ClientDetermined_TestExpiyDateUTC
        {
            get { return TestDateUTC.AddMinutes(CurrentlyAllowedTestAge_min); }
        }

        /// <summary>
        /// The GreenPassData members (without Details) as JSON, encrypted with a fresh AES key and
        /// IV; key and IV are encrypted with the server key. Result: Base64(EncryptAsym(key|IV)) +
        /// ":" + Base64(EncryptSym(json)); it never contains "|".
        /// </summary>
        public string SerializeToString(ICryptoProvider cryptoProvider)
        {
            Dictionary<string, object> values = new Dictionary<string, object>();
            foreach (PropertyInfo p in typeof(GreenPassData).GetProperties())
            {
                if (p.DeclaringType == typeof(GreenPassData) && p.Name != nameof(Details))
                    values.Add(p.Name, p.GetValue(this));
            }
            byte[] json = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(values));

            byte[] keyAndIV = new byte[48];
            using (RandomNumberGenerator rng = RandomNumberGenerator.Create())
            {
                rng.GetBytes(keyAndIV);
            }
            byte[] aesKey = new byte[32];
            byte[] aesIV = new byte[16];
            Buffer.BlockCopy(keyAndIV, 0, aesKey, 0, 32);
            Buffer.BlockCopy(keyAndIV, 32, aesIV, 0, 16);

            return Convert.ToBase64String(cryptoProvider.EncryptAsym(keyAndIV)) + ":" + Convert.ToBase64String(cryptoProvider.EncryptSym(json, aesKey, aesIV));
        }
    }
}
