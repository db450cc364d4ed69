// Stand-in for ComponentAce.Compression.Libs.zlib.ZInputStream (zlib.net): inflating read stream
// with the lower-case read(...) of the Java-style original, handing on to
// Org.BouncyCastle.Utilities.Zlib.ZInputStream.
using System.IO;

namespace ComponentAce.Compression.Libs.zlib
{
    public class ZInputStream : Org.BouncyCastle.Utilities.Zlib.ZInputStream
    {
        public ZInputStream(Stream input) : base(input)
        {
        }

        /// <summary>
        /// Reads up to len inflated bytes into b at off; returns the count, 0 at the end.
        /// </summary>
        public int read(byte[] b, int off, int len)
        {
            return Read(b, off, len);
        }
    }
}
