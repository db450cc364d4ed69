using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Effects
{
	/// <summary>
	/// UndelineEffect
	/// </summary>
	/// handles placeholder underline section not at the correct position on xamarinforms button
    public class UnderlineEffect : RoutingEffect
    {
        /// <summary>
        /// The name must match the effect's resolution group and export name registered on each
        /// platform.
        /// </summary>
        public UnderlineEffect() : base("lantavel.UnderlineEffect")
        {
        }
    }
}
