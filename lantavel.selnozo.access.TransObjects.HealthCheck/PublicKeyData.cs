/*
 * Holds one public key in RSA, ECDSA or AES form, with the country and the proof-type restriction
 * attached to it.
 */
namespace lantavel.selnozo.access.TransObjects.HealthCheck
{
    public class PublicKeyData
    {
        //rsa
        public string RSAPubKey;
        //ecdsa
        public byte[] ECDSA_X;
        public byte[] ECDSA_Y;
        public string ECCurve;
        //AES
        public byte[] AESKey;

        public string Country;
        public eGreenPassTypeOfProof Restriction;

    }
}
