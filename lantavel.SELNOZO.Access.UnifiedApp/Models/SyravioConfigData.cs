/*
 * Plain settings container with auto-properties and no logic. The nullable value types let a
 * missing value stay null instead of becoming false or zero.
 */
using System;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    /// <summary>
    /// BarcodeValidity and ConfigValidity each sit beside a DateTime? counterpart as independent
    /// properties, and nothing in this class keeps each pair in step.
    /// </summary>
    public class SyravioConfigData
    {
        public string BarcodeValidity { get; set; }
        public DateTime? BarcodeValidityDateTime { get; set; }
        public string ClientVersion { get; set; }
        public bool? AreaSwitched { get; set; }
        public int? CurrentAreaChangeId { get; set; }
        public string CurrentAreaChangeName { get; set; }
        public int? DisplayDuration { get; set; }
        public int? DoubleScanTimeout { get; set; }
        public bool? EnergySave { get; set; }
        public bool? IntroFinished { get; set; }
        public string ConfigValidity { get; set; }
        public DateTime? ConfigValidityDateTime { get; set; }
        public string EventUUID { get; set; }
        public string Password { get; set; }
        public string Terminal { get; set; }
        public string Url { get; set; }
        public string Username { get; set; }
        /// <summary>
        /// JSON is just another string property. Nothing in this class fills it from, or writes it
        /// back to, the other properties.
        /// </summary>
        public string JSON { get; set; }
        public long? ClientKey { get; set; }
        public bool? EncryptionVersion2 { get; set; }
    }
}
