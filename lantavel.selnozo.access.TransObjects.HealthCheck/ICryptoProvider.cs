namespace lantavel.selnozo.access.TransObjects.HealthCheck
{
    /// <summary>
    /// Encryption used when a pass is serialized for the server: asymmetric with the server key,
    /// symmetric with a given AES key and IV.
    /// </summary>
    public interface ICryptoProvider
    {
        byte[] EncryptAsym(byte[] rawData);
        byte[] EncryptSym(byte[] rawData, byte[] aesKey, byte[] aesIV);
        byte[] DecryptSym(byte[] encryptedData, byte[] aesKey, byte[] aesIV);
    }
}
