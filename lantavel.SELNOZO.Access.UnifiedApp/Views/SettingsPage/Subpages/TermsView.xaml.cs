/*
 * Code-behind for another build-time-compiled settings subpage that only loads its markup.
 */
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.SettingsPage.Subpages
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class TermsView
    {
        public TermsView()
        {
            // Creates the XAML-declared controls.
            InitializeComponent();
        }
    }
}
