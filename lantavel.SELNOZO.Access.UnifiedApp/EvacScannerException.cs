using System;
using lantavel.selnozo.access.TransObjects;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;

namespace lantavel.SELNOZO.Access.UnifiedApp
{
    /// <summary>
    /// Represents an exception that occurs on platform specific firmware (eg. Android, iOS, etc) or on obtaining information about specific hardware.
    /// </summary>
    public class EvacScannerException : ApplicationException
    {
        #region Constructors/Destructor ---------------------------------------------------------------------

        /// <summary>
        /// Constructor for initializing a new <see cref="EvacScannerException"/>.
        /// </summary>
        public EvacScannerException(ScanEngineType engineType, ScannerErrorCode errorCode)
        {
            // The message starts with the engine type followed by the translated error, so a
            // failure names the scan engine that raised it.
            _evacException = new EVACException(errorCode.ToTransObjErrorCode(), $"{engineType}: {errorCode.Translate()}");
        }

        /// <summary>
        /// Constructor for initializing a new <see cref="EvacScannerException"/>.
        /// </summary>
        public EvacScannerException(ScanEngineType engineType, ScannerErrorCode errorCode, string parameter)
        {
            // The parameter is appended verbatim after a second colon; a null parameter yields an
            // empty suffix.
            _evacException = new EVACException(errorCode.ToTransObjErrorCode(), $"{engineType}: {errorCode.Translate()}: {parameter}");
        }

        /// <summary>
        /// Constructor for initializing a new <see cref="EvacScannerException"/>.
        /// </summary>
        public EvacScannerException(ScanEngineType engineType, ScannerErrorCode errorCode, Exception innerexception)
        {
            // The engine and translated text go into a wrapping exception so the inner exception
            // stays reachable through the chain.
            _evacException = new EVACException(errorCode.ToTransObjErrorCode(), new Exception($"{engineType}: {errorCode.Translate()}", innerexception));
        }
        #endregion Constructors/Destructor ------------------------------------------------------------------

        #region Methods

        /// <summary>
        /// Gets a message that describes the current exception.
        /// </summary>
        /// <returns></returns>
        public string GetTranslatedMessage()
        {
            // With the inner-exception constructor the translated text lives on the wrapping
            // exception directly inside the EVACException; otherwise it is the EVACException's own
            // message.
            return _evacException.InnerException?.Message ?? ((Exception)_evacException).Message;
        }

        #endregion

        #region private fields
        /// <summary>
        /// The base exception's own message and inner exception are never set; all details live
        /// here.
        /// </summary>
        private EVACException _evacException;
        #endregion

        #region Getters

        /// <summary>
        /// Returns a property describing the error code as defined by the device.
        /// </summary>
        /// <returns></returns>
        public EVACException.eErrorCode GetErrorCode()
        {
            // Error code as mapped from the scanner code when the exception was built.
            return _evacException.errorCode;
        }

        public EVACException GetEVACException()
        {
            return _evacException;
        }

        #endregion
    }
}
