/*
 * Immutable progress snapshot of a download; PercentComplete is stored as passed in, not derived
 * from the byte counts.
 */
using System.Net.Http;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class DownloadProgress
    {
        public DownloadProgress(int percentage, long bytesReceived, 
                    long totalBytes)
        {
            this.PercentComplete = percentage;
            this.BytesReceived = bytesReceived;
            this.TotalBytes = totalBytes;
        }

        public long TotalBytes { get; private set; }
        public long BytesReceived { get; private set; }
        public int PercentComplete { get; private set; }
        /// <summary>
        /// True only on exact equality: 0 of 0 bytes counts as finished, 10 of 5 does not.
        /// </summary>
        public bool IsFinished { get { return BytesReceived == TotalBytes; } }
    }
}
