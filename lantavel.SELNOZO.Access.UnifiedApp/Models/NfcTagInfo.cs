/*
 * Describes a read NFC tag: its raw identifier bytes, a readable serial number built from those
 * bytes, and whether the tag is supported.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using System.Linq;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class NfcTagInfo: INfcTagInfo
    {
        public byte[] Identifier { get; }
        public string SerialNumber { get; set; }
        public bool IsSupported { get; private set; }

        /// <summary>
        /// Leaves Identifier and SerialNumber null and marks the tag as supported.
        /// </summary>
        public NfcTagInfo()
        {
            IsSupported = true;
        }

        public NfcTagInfo(byte[] identifier, bool isNdef = true)
        {
            Identifier = identifier;
            // Each byte becomes two uppercase hex digits, joined by colons, so bytes 4, 161 and 31
            // give "04:A1:1F". A null identifier gives an empty string.
            SerialNumber = identifier == null ? string.Empty : string.Join(":", identifier.Select(b => b.ToString("X2")));
            IsSupported = isNdef;
        }

        public override string ToString()
        {
            return string.Format("TagInfo: SerialNumber:{0}, Identifier: {1}, IsSupported:{2}", SerialNumber, Identifier, IsSupported);
        }
    }
}
