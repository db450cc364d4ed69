/*
 * Turns CBOR bytes into a tree of CborItem objects. Read dispatches on the reader's next state and
 * recurses for array elements, map values and tagged items. Integers, including map keys, are
 * boxed in the smallest .NET type that holds them. Callers therefore must look keys up with that
 * same type, for example (byte)4 or (short)-260, since a boxed int 4 does not equal a boxed byte
 * 4.
 */
using System;
using System.Collections.Generic;
using System.Formats.Cbor;

namespace lantavel.selnozo.access.TransObjects.HealthCheck.Cbor
{
    /// <summary>
    /// Decodes the first CBOR data item of a buffer into CborItem objects (built on
    /// System.Formats.Cbor, lax conformance).
    /// </summary>
    public class CborDecoder
    {
        private readonly byte[] _Data;

        public CborDecoder(byte[] data)
        {
            _Data = data;
        }

        public CborItem Decode()
        {
            // The third argument allows several root-level items, so Decode returns only the first
            // and ignores any bytes after it.
            return Read(new CborReader(_Data, CborConformanceMode.Lax, true));
        }

        private static CborItem Read(CborReader r)
        {
            switch (r.PeekState())
            {
                case CborReaderState.UnsignedInteger:
                case CborReaderState.NegativeInteger:
                    object n = ReadInteger(r);
                    return new CborItem(IntegerType(n), n);
                case CborReaderState.ByteString:
                case CborReaderState.StartIndefiniteLengthByteString:
                    // For an indefinite-length string the reader returns the chunks joined into
                    // one array.
                    return new CborItem(CborType.ByteArray, r.ReadByteString());
                case CborReaderState.TextString:
                case CborReaderState.StartIndefiniteLengthTextString:
                    return new CborItem(CborType.String, r.ReadTextString());
                case CborReaderState.StartArray:
                    r.ReadStartArray();
                    List<CborItem> items = new List<CborItem>();
                    // Elements are read until the array's end marker, so definite and indefinite
                    // lengths are handled the same way.
                    while (r.PeekState() != CborReaderState.EndArray)
                        items.Add(Read(r));
                    r.ReadEndArray();
                    return new CborItem(CborType.Array, items.ToArray());
                case CborReaderState.StartMap:
                    r.ReadStartMap();
                    CborDictionary dict = new CborDictionary();
                    while (r.PeekState() != CborReaderState.EndMap)
                    {
                        // Keys go through ReadKey so integer and text keys become plain values
                        // that compare by value.
                        object key = ReadKey(r);
                        // A repeated key overwrites the earlier value, so the last occurrence
                        // wins.
                        dict[key] = Read(r);
                    }
                    r.ReadEndMap();
                    return new CborItem(CborType.Map, dict);
                case CborReaderState.Tag:
                    ulong tag = (ulong)r.ReadTag();
                    // The tag number is stored on a wrapper item whose value is the tagged item;
                    // GetInner unwraps it.
                    return new CborItem(CborType.Tag, Read(r), (int)tag);
                case CborReaderState.Boolean:
                    return new CborItem(CborType.Bool, r.ReadBoolean());
                case CborReaderState.Null:
                    r.ReadNull();
                    return new CborItem(CborType.Null, null);
                case CborReaderState.HalfPrecisionFloat:
                    // All float widths are widened to double, and Type keeps the original width.
                    return new CborItem(CborType.Float16, (double)r.ReadHalf());
                case CborReaderState.SinglePrecisionFloat:
                    return new CborItem(CborType.Float32, (double)r.ReadSingle());
                case CborReaderState.DoublePrecisionFloat:
                    return new CborItem(CborType.Float64, r.ReadDouble());
                default:
                    // undefined and other simple values carry no value here
                    r.ReadSimpleValue();
                    return new CborItem(CborType.Null, null);
            }
        }

        private static object ReadKey(CborReader r)
        {
            switch (r.PeekState())
            {
                case CborReaderState.UnsignedInteger:
                case CborReaderState.NegativeInteger:
                    return ReadInteger(r);
                case CborReaderState.TextString:
                case CborReaderState.StartIndefiniteLengthTextString:
                    return r.ReadTextString();
                default:
                    // Any other key becomes a CborItem, which has no value equality, so such a key
                    // can be found only by enumerating the map.
                    return Read(r);
            }
        }

        /// <summary>
        /// Boxes the integer as the smallest type that holds it.
        /// </summary>
        private static object ReadInteger(CborReader r)
        {
            if (r.PeekState() == CborReaderState.UnsignedInteger)
            {
                ulong u = r.ReadUInt64();
                // Unsigned values pick the first type that fits: 200 becomes byte and 300 becomes
                // ushort.
                if (u <= byte.MaxValue) return (byte)u;
                if (u <= ushort.MaxValue) return (ushort)u;
                if (u <= uint.MaxValue) return (uint)u;
                return u;
            }
            // CBOR stores a negative value as -1 minus the encoded number; for -260 the encoded
            // number is 259.
            ulong encoded = r.ReadCborNegativeIntegerRepresentation();
            // Above long.MaxValue, -1 - encoded would not fit in a long.
            if (encoded > long.MaxValue)
                throw new OverflowException("CBOR negative integer out of range");
            long l = -1 - (long)encoded;
            // -260 is below sbyte.MinValue, so it is boxed as short, which matches the (short)-260
            // claim look-up.
            if (l >= sbyte.MinValue) return (sbyte)l;
            if (l >= short.MinValue) return (short)l;
            if (l >= int.MinValue) return (int)l;
            return l;
        }

        /// <summary>
        /// The Type follows the boxed .NET type, so it always agrees with the value ReadInteger
        /// returned.
        /// </summary>
        private static CborType IntegerType(object n)
        {
            if (n is byte) return CborType.UInt8;
            if (n is ushort) return CborType.UInt16;
            if (n is uint) return CborType.UInt32;
            if (n is ulong) return CborType.UInt64;
            if (n is sbyte) return CborType.Int8;
            if (n is short) return CborType.Int16;
            if (n is int) return CborType.Int32;
            return CborType.Int64;
        }
    }
}
