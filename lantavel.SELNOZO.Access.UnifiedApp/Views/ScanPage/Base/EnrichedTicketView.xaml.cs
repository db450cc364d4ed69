/*
 * Code-behind for a Xamarin.Forms content view whose whole layout is declared in XAML.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.ScanPage.Base
{
    public partial class EnrichedTicketView : ContentView
    {
        public EnrichedTicketView()
        {
            // Builds the XAML-declared elements; named elements stay null until this call runs.
            InitializeComponent();
        }
    }
}
