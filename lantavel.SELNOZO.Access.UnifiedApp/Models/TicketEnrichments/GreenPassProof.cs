/*
 * Plain holder for one green-pass proof: type, data, settings, status, check result and a string.
 * Each is exposed through a property that only reads or writes its field, with no notification or
 * checks.
 */
namespace lantavel.SELNOZO.Access.UnifiedApp.Models.TicketEnrichments
{
    using selnozo.access.TransObjects.HealthCheck;
    public class GreenPassProof
    {
        #region members

        private eGreenPassTypeOfProof _proofType;
        private GreenPassData _data;
        private eGreenPassSettings _settings;
        private eGreenPassStatus _status;
        private eGreenPassCheckResult _checkResult;
        /// <summary>
        /// Stored exactly as assigned; nothing here parses or compares it.
        /// </summary>
        private string _originalString;

        #endregion

        #region properties

        public eGreenPassTypeOfProof ProofType { get => _proofType; set => _proofType = value; }
        public GreenPassData Data { get => _data; set => _data = value; }
        public eGreenPassSettings Settings { get => _settings; set => _settings = value; }
        public eGreenPassStatus Status { get => _status; set => _status = value; }
        public eGreenPassCheckResult CheckResult { get => _checkResult; set => _checkResult = value; }
        public string OriginalString { get => _originalString; set => _originalString = value; }

        #endregion
    }
}
