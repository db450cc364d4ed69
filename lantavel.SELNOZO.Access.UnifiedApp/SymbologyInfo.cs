using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;

namespace lantavel.SELNOZO.Access.UnifiedApp
{
    /// <summary>
    /// Describes the settings of a barcode symbology.
    /// </summary>
    public class SymbologyInfo : ISymbologyInfo
    {
        #region Properties ----------------------------------------------------------------------------------

        /// <summary>
        /// Status of the symbology.
        /// </summary>
        public bool Enabled { get; }

        /// <summary>
        /// The type of the symbology.
        /// </summary>
        public eSymbology Symbology { get; }

        /// <summary>
        /// The maximum length.
        /// </summary>
        public int MaxLength { get; }

        /// <summary>
        /// The minimum length.
        /// </summary>
        public int MinLength { get; }

        #endregion Properties -------------------------------------------------------------------------------

        #region Constructors/Destructor ---------------------------------------------------------------------

        /// <summary>
        /// Constructor for initializing a new <see cref="SymbologyInfo"/>.
        /// </summary>
        public SymbologyInfo()
        {

        }

        /// <summary>
        /// Constructor for initializing a new <see cref="SymbologyInfo"/>.
        /// </summary>
        public SymbologyInfo(eSymbology symbology, int minLength, int maxLength, bool enabled)
        {
            // No range check is made: a minimum above the maximum, or negative lengths, are stored
            // as given.
            Symbology = symbology;
            MinLength = minLength;
            MaxLength = maxLength;
            // The parameterless constructor leaves every property at its default: disabled, zero
            // lengths and the zero symbology value.
            Enabled = enabled;
        }

        /// <summary>
        /// Constructor for initializing a new <see cref="SymbologyInfo"/>.
        /// </summary>
        public SymbologyInfo(int from_Transdef_eSymbology_Value, int minLength, int maxlength, bool enabled) : this((eSymbology)from_Transdef_eSymbology_Value, minLength, maxlength, enabled) { }

        #endregion Constructors/Destructor ------------------------------------------------------------------
    }
}
