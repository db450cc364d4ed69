/*
 * Code-behind for a settings subpage whose XAML is compiled at build time; construction just loads
 * that markup.
 */
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.SettingsPage;
using Xamarin.Forms.Xaml;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.SettingsPage.Subpages
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class FeedbackView
    {
        public FeedbackView()
        {
            // Builds the controls declared in the paired XAML.
            InitializeComponent();
        }
    }
}
