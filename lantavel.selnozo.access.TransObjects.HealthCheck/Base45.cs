/*
 * Decodes Base45 text by reading characters in groups of three, each a base-45 number with the
 * least significant digit first. A full group yields two bytes and a final pair yields one byte.
 */
using System;
using System.IO;

namespace lantavel.selnozo.access.TransObjects.HealthCheck
{
    /// <summary>
    /// Base45 decoding (RFC 9285): each 3 characters give 2 bytes, 2 trailing characters 1 byte.
    /// </summary>
    internal static class Base45
    {
        private const string _Alphabet = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ $%*+-./:";

        internal static byte[] Decode(string input)
        {
            // A length of 1 modulo 3 would leave a single character, which encodes no byte and
            // would also index past the end.
            if (input.Length % 3 == 1)
                throw new FormatException("Invalid Base45 length");
            using (MemoryStream ms = new MemoryStream(input.Length * 2 / 3 + 1))
            {
                for (int i = 0; i < input.Length; i += 3)
                {
                    // For "123": 1 + 2*45 + 3*2025 = 6166 = 0x1816, written as 0x18 then 0x16.
                    int n = Value(input[i]) + Value(input[i + 1]) * 45;
                    if (i + 2 < input.Length)
                    {
                        n += Value(input[i + 2]) * 45 * 45;
                        // Three characters can reach 45^3-1 = 91124, so values above 0xFFFF are
                        // rejected instead of being truncated to two bytes.
                        if (n > 0xFFFF)
                            throw new FormatException("Invalid Base45 triplet");
                        ms.WriteByte((byte)(n >> 8));
                    }
                    else if (n > 0xFF)
                    {
                        throw new FormatException("Invalid Base45 pair");
                    }
                    ms.WriteByte((byte)n);
                }
                return ms.ToArray();
            }
        }

        private static int Value(char c)
        {
            int v = _Alphabet.IndexOf(c);
            if (v < 0)
                throw new FormatException("Invalid Base45 character");
            return v;
        }
    }
}
