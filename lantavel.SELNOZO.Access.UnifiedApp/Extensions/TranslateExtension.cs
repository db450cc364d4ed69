using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using lantavel.selnozo.access.TransObjects;
using lantavel.selnozo.access.TransObjects.HealthCheck;

namespace lantavel.SELNOZO.Access.UnifiedApp.Extensions
{
    /// <summary>
    /// TranslateExtension
    /// </summary>
    internal static class TranslateExtension
    {
        /// <summary>
        /// Translate string into translation value of key
        /// as translation function translated literal string values of the source code:
        /// "Translate me".Translate() 
        /// </summary>
        internal static string Translate(this string str)
        {
            // Looks up the translation in the current session, so a session must exist before any
            // call.
            return Singleton<SessionService>.Instance.Session.trlt(str);
        }

		/// <summary>
		/// Translate string into translation value of key and a context
		/// as translation function translated literal string values of source code:
		/// "Translate me".Translate("Transalte")
		/// </summary>
		internal static string Translate(this string str, string context)
		{
			return Singleton<SessionService>.Instance.Session.trlt(context, str);
		}

		/// <summary>
		/// Translate eErrorCode into translated value
		/// </summary>
		/// <param name="errorCode">eErrorCode - Error to translate</param>
		/// <returns></returns>
		internal static string Translate(this EVACException.eErrorCode errorCode)
		{
			return Singleton<SessionService>.Instance.Session.trlt(errorCode);
		}

		/// <summary>
		/// Translate eGreenPassCheckResult into translated value
		/// </summary>
		/// <param name="errorCode">eGreenPassCheckResult - Result to translate</param>
		/// <returns></returns>
		internal static string Translate(this eGreenPassCheckResult errorCode)
		{
			// Looked up under the fixed context "GreenPassCheckResult", with the enum member name
			// as the key.
			return Singleton<SessionService>.Instance.Session.trlt("GreenPassCheckResult", errorCode.ToString());
		}

		/// <summary>
		/// Translate Scannererror into translated value
		/// </summary>
		/// <param name="errorCode">ScannerErrorCode - Error to translate</param>
		/// <returns></returns>
		internal static string Translate(this ScannerErrorCode errorCode)
        {
            return Translate(errorCode.ToTransObjErrorCode());
        }

		/// <summary>
		/// ToTransObjErrorCode
		/// CastTo
		/// </summary>
		/// <returns></returns>
		public static EVACException.eErrorCode ToTransObjErrorCode(this ScannerErrorCode errorCode)
		{
			// A numeric cast, so each ScannerErrorCode must share its numeric value with the
			// matching eErrorCode. Unmatched values pass through as undefined members.
			return (EVACException.eErrorCode)errorCode;
		}

		/// <summary>
		/// ToScannerErrorCode
		/// CastTo
		/// </summary>
		/// <param name="errorCode">eErrorCode - Error to cast</param>
		/// <returns>ScannerErrorCode</returns>
		public static ScannerErrorCode ToScannerErrorCode(this EVACException.eErrorCode errorCode)
        {
            return (ScannerErrorCode)errorCode;
        }
    }
}
