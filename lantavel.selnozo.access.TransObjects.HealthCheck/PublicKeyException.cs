/*
 * Exceptions for public key lookup: a common base that carries a message, with fixed-message
 * subtypes for a key that is not found and a key restricted to another type of proof.
 */
using System;

namespace lantavel.selnozo.access.TransObjects.HealthCheck
{
    public class PublicKeyException : Exception
    {
        public PublicKeyException(string message) : base(message) { }
    }

    public class PublicKeyNotFoundException : PublicKeyException
    {
        public PublicKeyNotFoundException() : base("Public key not found") { }
    }

    public class PublicKeyRestrictionException : PublicKeyException
    {
        public PublicKeyRestrictionException() : base("Public key is restricted to another type of proof") { }
    }
}
