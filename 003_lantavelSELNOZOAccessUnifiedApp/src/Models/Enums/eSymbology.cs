namespace lantavel.SELNOZO.Access.UnifiedApp.Models.Enums
{
    /// <summary>
    /// Values are fixed integers, so stored or exchanged numbers keep meaning only if existing
    /// members are never renumbered. Zero, none, differs from Undefined, which has its own value.
    /// Ean_All sits apart from Ean8, Ean13 and Ean128, so one type may match either the grouped or
    /// the specific member.
    /// </summary>
    public enum eSymbology
    {
        none = 0,
        I2of5 = 1,
        Code128 = 2,
        Datamatrix = 3,
        Code39 = 4,
        Ean_All = 5,
        D2of5 = 6,
        Aztec = 7,
        Qrcode = 8,
        Pdf417 = 9,
        Code93 = 10,
        Auspostal = 11,
        Bookland = 12,
        Canpostal = 13,
        Chinese2of5 = 14,
        Codabar = 15,
        Code11 = 16,
        Code32 = 17,
        CompositeAb = 18,
        CompositeC = 19,
        Coupon = 20,
        DatabarCoupon = 21,
        Dutchpostal = 22,
        Ean128 = 23,
        Ean13 = 24,
        Ean8 = 25,
        Gs1Databar = 26,
        Gs1DatabarExp = 27,
        Gs1DatabarLim = 28,
        Gs1Datamatrix = 29,
        Gs1Qrcode = 30,
        Hanxin = 31,
        Iata2of5 = 32,
        Isbt128 = 33,
        Jappostal = 34,
        Korean3of5 = 35,
        Mailmark = 36,
        Matrix2of5 = 37,
        Maxicode = 38,
        Micropdf = 39,
        Microqr = 40,
        Msi = 41,
        Ocr = 42,
        Signature = 43,
        Tlc39 = 44,
        Trioptic39 = 45,
        Ukpostal = 46,
        Undefined = 47,
        Upca = 48,
        Upce0 = 49,
        Upce1 = 50,
        Us4state = 51,
        Us4stateFics = 52,
        Usplanet = 53,
        Uspostnet = 54
    }
}
