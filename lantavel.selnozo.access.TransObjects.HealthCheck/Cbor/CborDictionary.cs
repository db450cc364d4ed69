using System.Collections.Generic;

namespace lantavel.selnozo.access.TransObjects.HealthCheck.Cbor
{
    /// <summary>
    /// A decoded CBOR map. Integer keys are boxed as the smallest fitting type (byte for 0..255,
    /// sbyte for -128..-1, short, ushort, int, uint, long, ulong), text keys as string, so look-ups
    /// use e.g. (byte)4 or (short)-250.
    /// </summary>
    public class CborDictionary : Dictionary<object, CborItem>
    {
    }
}
