using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;

namespace lantavel.SELNOZO.Access.UnifiedApp.Droid.Models
{
    /// <inheritdoc />
    /// <summary>
    /// Convinience class to simplify 
    /// initialisation of SymbologyInfo
    /// </summary>
    public class SymbologyInfo : ISymbologyInfo
    {
        /// <summary>
        /// <see cref="eSymbology"/>
        /// </summary>
        public eSymbology Symbology { get; }

        /// <summary>
        /// Min length of barcode
        /// </summary>
        public int MinLength { get; }

        /// <summary>
        /// Max length of the barcode
        /// </summary>
        public int MaxLength { get; }

        /// <summary>
        /// Activation status
        /// </summary>
        public bool Enabled { get; }

        /// <summary>
        /// Default constructor
        /// </summary>
        public SymbologyInfo()
        {

        }
        /// <summary>
        /// Constructor with parameters
        /// </summary>
        /// <param name="symbology">Symbology for symbology info</param>
        /// <param name="minLength">Minimum length of barcode for symbology</param>
        /// <param name="maxLength">Maximum length of barcode for symbology</param>
        /// <param name="enabled">Symbologies enabled?</param>
        public SymbologyInfo(eSymbology symbology, int minLength, int maxLength, bool enabled)
        {
            // Limits are stored unchecked; a maximum of 0 or a minimum above the maximum is
            // treated as no limit by the length check.
            Symbology = symbology;
            MinLength = minLength;
            MaxLength = maxLength;
            // Enabled only controls which formats are allowed when others are disabled; the length
            // check reads the limits regardless.
            Enabled = enabled;
        }
    }
}
