/*
 * Lists the kinds of value a CBOR item can hold, with integers and floats split by width and sign;
 * members are numbered 0 (Null) to 23 (StopCode).
 */
namespace lantavel.selnozo.access.TransObjects.HealthCheck.Cbor
{
    public enum CborType
    {
        Null,
        Bool,
        UInt8,
        UInt16,
        UInt32,
        UInt64,
        Int8,
        Int16,
        Int32,
        Int64,
        Float16,
        Float32,
        Float64,
        ByteArray,
        String,
        Array,
        Map,
        DateTime,
        DecimalFraction,
        BigNum,
        UBitNum,
        BigFloat,
        Tag,
        /// <summary>
        /// Values are implicit and set by order, so adding a member after this one keeps existing
        /// values, while inserting one earlier shifts every later value.
        /// </summary>
        StopCode
    }
}
