/*
 * Code-behind for a Xamarin.Forms view whose XAML layout is compiled at build time.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.ScanPage.Base
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class HeaderSyncView : ContentView
    {
        public HeaderSyncView()
        {
            // Builds the XAML-defined content; named elements stay null until this runs.
            InitializeComponent();
        }
    }
}
