namespace lantavel.SELNOZO.Access.UnifiedApp.Abstractions
{
    /// <summary>
    /// A read NFC tag.
    /// </summary>
    public interface INfcTagInfo
    {
        byte[] Identifier { get; }
        string SerialNumber { get; }
        bool IsSupported { get; }
    }
}
