using System;

namespace lantavel.selnozo.access.TransObjects.HealthCheck.Cbor
{
    /// <summary>
    /// One decoded CBOR data item. A tagged item has Type Tag, its tag number in Tag and the tagged
    /// item in GetInner(); untagged items have Tag -1.
    /// </summary>
    public class CborItem
    {
        private readonly object _Value;

        internal CborItem(CborType type, object value, int tag = -1)
        {
            Type = type;
            _Value = value;
            Tag = tag;
        }

        public CborType Type { get; private set; }
        public int Tag { get; private set; }

        /// <summary>
        /// The tagged item of a tag, or the item itself when it is not tagged.
        /// </summary>
        public CborItem GetInner()
        {
            return Type == CborType.Tag ? (CborItem)_Value : this;
        }

        public CborItem[] AsArray()
        {
            return (CborItem[])_Value;
        }

        public CborDictionary AsDict()
        {
            return (CborDictionary)_Value;
        }

        public byte[] AsBytes()
        {
            return (byte[])_Value;
        }

        /// <summary>
        /// Text of a text string, null for a CBOR null.
        /// </summary>
        public string AsString()
        {
            return (string)_Value;
        }

        public bool AsBool()
        {
            return (bool)_Value;
        }

        public long AsInt64()
        {
            return Convert.ToInt64(_Value);
        }

        public int AsInt32()
        {
            return Convert.ToInt32(_Value);
        }

        public uint AsUInt32()
        {
            return Convert.ToUInt32(_Value);
        }
    }
}
